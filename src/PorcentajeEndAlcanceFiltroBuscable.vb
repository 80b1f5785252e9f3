Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Deja buscable y multi-marcable cualquier caja de filtro (CheckedListBox
''' + su TextBox buscador). Se enciende por caja con UNA llamada y no toca
''' la lógica de filtrado: sólo añade
'''  - Texto guía en gris en el buscador.
'''  - Recuento de marcados en el título ("Filtro Cods. · 3").
'''  - Multi-marcado: las marcas se conservan aunque el buscador las oculte.
'''    Totales de marcados sobre el catálogo COMPLETO, no sobre lo filtrado.
''' </summary>
Friend Class PorcentajeEndAlcanceFiltroBuscable

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr,
                                        lParam As String) As IntPtr
    End Function
    Private Const EmSetCueBanner As Integer = &H1501

    Public Event Cambiado As EventHandler

    Private ReadOnly _txt As TextBox
    Private ReadOnly _clb As CheckedListBox
    Private ReadOnly _textoGuia As String
    Private ReadOnly _marcados As New HashSet(Of Integer)
    Private _gb As GroupBox
    Private _titulo As String
    Private _catalogo As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
    Private _totalCatalogo As Integer
    Private _cuentas As Dictionary(Of Integer, Integer)
    Private _reconstruyendo As Boolean

    Public Sub New(txt As TextBox, clb As CheckedListBox, textoGuia As String)
        _txt = txt
        _clb = clb
        _textoGuia = textoGuia

        AddHandler _txt.TextChanged, AddressOf OnBuscarTextChanged
        ' The cue banner lives in the native control, so it is sent again whenever the handle is
        ' recreated.
        AddHandler _txt.HandleCreated, Sub() AplicarTextoGuia()
        AddHandler _clb.ItemCheck, AddressOf OnItemCheck
        AplicarTextoGuia()
    End Sub

    Private Sub AplicarTextoGuia()
        ' wParam 1 keeps the guide text visible while the box has focus.
        ' Sin user32 (Mono) no hay texto guía; el buscador funciona igual.
        If Not String.IsNullOrEmpty(_textoGuia) AndAlso _txt.IsHandleCreated Then
            Try : SendMessage(_txt.Handle, EmSetCueBanner, New IntPtr(1), _textoGuia)
            Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
            End Try
        End If
    End Sub

    ' Caja del título (GroupBox) cuyo texto se actualiza con el recuento
    ' de marcados. Optativo: si no se fija, sólo hay marcado múltiple.
    Public Sub FijarCaja(gb As GroupBox, titulo As String)
        _gb = gb
        _titulo = titulo
        ActualizarTitulo()
    End Sub

    Public ReadOnly Property IdsMarcados As HashSet(Of Integer)
        Get
            ' Returns a copy, so callers cannot change the checks through it.
            Return New HashSet(Of Integer)(_marcados)
        End Get
    End Property

    ' Vuelca los ids marcados a una lista destino. Si están marcados todos
    ' los del catálogo no se añade ninguno: lista vacía equivale a no filtrar.
    Public Sub VolcarIdsMarcados(destino As List(Of Integer))
        If destino Is Nothing OrElse _marcados.Count = 0 Then Return
        ' Every catalog item checked means no filter: with 5 valid ids in the catalog and 5
        ' checked, nothing is added, the same as an empty list.
        If _totalCatalogo > 0 AndAlso _marcados.Count >= _totalCatalogo Then
            ' Todos los elementos → equivale a no filtrar: no se añade ninguno.
            Return
        End If
        For Each id As Integer In _marcados
            If id > 0 Then destino.Add(id)
        Next
    End Sub

    ' catálogo COMPLETO (accesos, marcas…) usado como ámbito por el multimarcado
    Public Sub FijarCatalogo(items As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo))
        _catalogo = items
        _totalCatalogo = 0
        If items IsNot Nothing Then
            For Each it In items
                ' Only non-null items with a positive id count, matching what Reconstruir can show
                ' and check.
                If it IsNot Nothing AndAlso it.Id > 0 Then _totalCatalogo += 1
            Next
        End If
        Reconstruir()
    End Sub

    ' Cuentas por item (opcional): si se fijan, cada casilla muestra su total.
    Public Sub AplicarCuentas(cuentas As Dictionary(Of Integer, Integer))
        _cuentas = cuentas
        Reconstruir()
    End Sub

    ' Quita todas las marcas y el buscador. Sólo avisa si había algo que quitar.
    Public Sub Restablecer()
        Dim habia As Boolean = _marcados.Count > 0
        _marcados.Clear()
        If _txt.Text.Length > 0 Then
            ' Setting the text rebuilds through TextChanged. Calling Reconstruir as well would
            ' rebuild twice.
            _txt.Text = ""   ' TextChanged reconstruye la lista
        Else
            Reconstruir()
        End If
        ' Raised after the rebuild, so listeners see the list and title already updated.
        If habia Then RaiseEvent Cambiado(Me, EventArgs.Empty)
    End Sub

    ' Marca/desmarca SOLO lo que la lista filtrada muestra ahora mismo,
    ' conservando el resto de marcas fuera del filtro.
    Public Sub MarcarVisibles(marcar As Boolean)
        If _clb.Items.Count = 0 Then Return
        Dim cambio As Boolean = False
        For Each o As Object In _clb.Items
            Dim it = TryCast(o, PorcentajeEndAlcanceConsultas.ItemCatalogo)
            If it Is Nothing OrElse it.Id <= 0 Then Continue For
            If marcar Then
                If _marcados.Add(it.Id) Then cambio = True
            Else
                If _marcados.Remove(it.Id) Then cambio = True
            End If
        Next
        ' A bulk change rebuilds once and raises a single Cambiado, however many items changed.
        If cambio Then
            Reconstruir()
            RaiseEvent Cambiado(Me, EventArgs.Empty)
        End If
    End Sub

    Private Sub OnBuscarTextChanged(sender As Object, e As EventArgs)
        Reconstruir()
    End Sub

    Private Sub OnItemCheck(sender As Object, e As ItemCheckEventArgs)
        ' ItemCheck fires before the box changes its state, so the new state must be read from
        ' e.NewValue, not from the box.
        If _reconstruyendo Then Return ' ItemCheck lo dispara el programa al rehacer
        Dim it = TryCast(_clb.Items(e.Index), PorcentajeEndAlcanceConsultas.ItemCatalogo)
        If it Is Nothing OrElse it.Id <= 0 Then Return
        If e.NewValue = CheckState.Checked Then
            _marcados.Add(it.Id)
        Else
            _marcados.Remove(it.Id)
        End If
        ActualizarTitulo()
        RaiseEvent Cambiado(Me, EventArgs.Empty)
    End Sub

    Private Sub Reconstruir()
        _reconstruyendo = True
        ' Read before Clear, which drops the scroll position.
        Dim tope = _clb.TopIndex
        _clb.BeginUpdate()
        Try
            _clb.Items.Clear()
            If _catalogo IsNot Nothing Then
                Dim terminos = TerminosBusqueda()
                For Each it In _catalogo
                    If it Is Nothing OrElse it.Id <= 0 Then Continue For
                    ' Sólo los que casen con el buscador tecleado en la caja.
                    If Casa(it, terminos) Then
                        If _cuentas Is Nothing Then
                            ' Catalog items are shared and changed in place, so counts from an
                            ' earlier AplicarCuentas must be cleared here.
                            it.Cuenta = Nothing
                        Else
                            ' Sin entrada en _cuentas = 0: que el total de las
                            ' casillas cuadre con el del resumen aunque alguna
                            ' consulta pudiera omitirla.
                            Dim n As Integer = 0
                            _cuentas.TryGetValue(it.Id, n)
                            it.Cuenta = n
                        End If
                        _clb.Items.Add(it, _marcados.Contains(it.Id))
                    End If
                Next
            End If
            ' conservamos el scroll al rehacer la lista
            If tope > 0 AndAlso tope < _clb.Items.Count Then _clb.TopIndex = tope
        Finally
            _clb.EndUpdate()
            ' Cleared in Finally so a failed rebuild cannot leave user checks ignored.
            _reconstruyendo = False
        End Try
        ActualizarTitulo()
    End Sub

    Private Function TerminosBusqueda() As String()
        Dim busq = If(_txt.Text, "").Trim()
        If busq.Length = 0 Then Return New String() {}
        ' Terms are upper-cased like the code in Casa, so matching ignores case. Every term must
        ' appear, in any order: "AB 12" matches "12-XAB" but not "AB-34".
        Return busq.ToUpperInvariant().Split(New Char() {" "c},
                                             StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Shared Function Casa(it As PorcentajeEndAlcanceConsultas.ItemCatalogo,
                                 terminos As String()) As Boolean
        If terminos.Length = 0 Then Return True
        Dim cod = If(it.Cod, "").ToUpperInvariant()
        For Each t In terminos
            If cod.IndexOf(t, StringComparison.Ordinal) < 0 Then Return False
        Next
        Return True
    End Function

    Private Sub ActualizarTitulo()
        If _gb Is Nothing Then Return
        If _marcados.Count = 0 Then
            _gb.Text = _titulo
        Else
            ' Invariant culture keeps the count free of locale digit formatting.
            _gb.Text = _titulo & " · " & _marcados.Count.ToString(
                System.Globalization.CultureInfo.InvariantCulture)
        End If
    End Sub

End Class
