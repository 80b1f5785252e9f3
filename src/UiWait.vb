Option Strict On
Option Explicit On

Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Espera global del sistema (punto único).
'''
'''  • Begin/End se emparejan mediante un contador. El overlay sólo se muestra
'''    si, al cabo del umbral (ms) desde el primer Begin, aún no se ha
'''    ejecutado el End correspondiente.
'''
'''  • Si hay una ventana modal del hilo actual (MessageBox, dialog genérico…)
'''    no se muestra overlay. Al abrirse una modal se cierra el overlay y se
'''    resetea la espera.
'''
'''  • RunAsync ejecuta el trabajo (await) entre Begin y End.
'''
'''  • Cancelación: el overlay expone botón Cancelar, que dispara el
'''    CancellationToken de la RunAsync en curso. La cancelación nunca rompe el End.
'''
'''  • WatchProgressBar(pb) empareja Begin/End con pb.Visible.
'''
'''  • Install() instala un temporizador (1s) que engancha las ProgressBars
'''    de los formularios abiertos.
''' </summary>
Public Module UiWait

    ' ===================== Constantes y estado =====================

    Public Const UmbralMsPorDefecto As Integer = 2000

    Private _busyDepth As Integer
    Private _mensaje As String = "Procesando…"
    Private ReadOnly _sync As New Object()

    Private _owner As Form
    Private _overlay As DodoWaitOverlay
    Private _tmrShow As System.Windows.Forms.Timer
    Private _installed As Boolean
    Private _discover As System.Windows.Forms.Timer

    Private ReadOnly _watchedPb As New HashSet(Of Integer)
    Private ReadOnly _activePb As New HashSet(Of Integer)

    ' CancellationTokenSource de la RunAsync actual (si hay una).
    ' CancelAndEnd la cancela.
    Private _cts As CancellationTokenSource
    Private _userCancelled As Boolean

    ' Ventanas modales abiertas en el hilo actual (Application.EnterThreadModal).
    ' Si hay al menos una → no mostramos overlay aunque se cumpla el umbral.
    Private _modalDepth As Integer

    ' Generación actual del intento de overlay. Se incrementa cada vez que
    ' hay replan / finalización para que cualquier Timer.Tick tardío que
    ' llegue a la cola UI sepa que ya no debe mostrar nada.
    Private _showGeneration As Integer

    ' ===================== Install (Idle Discovery) =====================

    Public Sub Install()
        SyncLock _sync
            If _installed Then Return
            _installed = True
            ' This is a WinForms timer, so it ticks on the thread that calls Install. Later
            ' calls return early, so the modal handlers are added once.
            _discover = New System.Windows.Forms.Timer With {.Interval = 1000}
            AddHandler _discover.Tick, AddressOf OnDiscoverTick
            _discover.Start()
            AddHandler Application.EnterThreadModal, AddressOf OnEnterThreadModal
            AddHandler Application.LeaveThreadModal, AddressOf OnLeaveThreadModal
        End SyncLock
    End Sub

    Private Sub OnDiscoverTick(sender As Object, e As EventArgs)
        Try
            Dim abiertos() As Form = Nothing
            Try
                ' The snapshot lets forms open or close during the loop. If it fails, this
                ' tick is skipped.
                abiertos = Application.OpenForms.Cast(Of Form).ToArray()
            Catch
                Exit Sub
            End Try
            If abiertos Is Nothing Then Exit Sub
            ' Mono no lanza Application.EnterThreadModal: si hay un Form modal abierto, el overlay
            ' se cierra aquí como lo haría OnEnterThreadModal, para no tapar la ventana modal.
            If _overlay IsNot Nothing AndAlso abiertos.Any(Function(m) m IsNot Nothing AndAlso Not m.IsDisposed AndAlso m.Modal AndAlso Not TypeOf m Is DodoWaitOverlay) Then
                OnEnterThreadModal(Nothing, EventArgs.Empty)
                OnLeaveThreadModal(Nothing, EventArgs.Empty)
            End If
            For Each f In abiertos
                If f Is Nothing OrElse f.IsDisposed Then Continue For
                ' The overlay and the splash are excluded, so their bars never start a wait.
                If TypeOf f Is DodoWaitOverlay Then Continue For
                If TypeOf f Is SplashDodoForm Then Continue For
                AttachForm(f)
            Next
        Catch
        End Try
    End Sub

    Private Sub AttachForm(ByVal f As Form)
        Try
            For Each pb In EnumerarProgressBars(f)
                WatchProgressBar(pb, f)
            Next
        Catch
        End Try
    End Sub

    Private Function EnumerarProgressBars(ByVal root As Control) As List(Of ProgressBar)
        Dim acc As New List(Of ProgressBar)
        RecolectarProgressBars(root, acc)
        Return acc
    End Function

    Private Sub RecolectarProgressBars(ByVal c As Control, ByVal list As List(Of ProgressBar))
        If c Is Nothing Then Exit Sub
        Dim pb As ProgressBar = TryCast(c, ProgressBar)
        If pb IsNot Nothing Then list.Add(pb)
        For Each child In c.Controls
            RecolectarProgressBars(CType(child, Control), list)
        Next
    End Sub

    ' ===================== API central =====================

    Public Sub Begin(Optional ByVal mensaje As String = "Procesando…",
                     Optional ByVal owner As Form = Nothing,
                     Optional ByVal umbralMs As Integer = UmbralMsPorDefecto)

        SyncLock _sync
            _busyDepth += 1
            ' A blank message keeps the previous one. Messages are stored trimmed.
            If Not String.IsNullOrWhiteSpace(mensaje) Then _mensaje = mensaje.Trim()
            ' The owner persists across cycles. The last non-disposed owner passed wins, even
            ' after End.
            If owner IsNot Nothing AndAlso Not owner.IsDisposed Then _owner = owner
            ' Only the first Begin (depth 0 → 1) schedules the timer. Nested Begins only
            ' replace the message and owner, and their threshold is ignored.
            If _busyDepth <> 1 Then Exit Sub
            _userCancelled = False
            ' A negative threshold falls back to 2000 ms. Zero becomes 1 ms through Math.Max
            ' when the timer is created.
            ProgramarMostrarOverlay_NoLock(If(umbralMs < 0, UmbralMsPorDefecto, umbralMs))
        End SyncLock
    End Sub

    Public Sub [End]()
        Dim ov As DodoWaitOverlay = Nothing
        SyncLock _sync
            ' An unmatched End at depth 0 is ignored, so the counter never goes negative.
            If _busyDepth <= 0 Then Exit Sub
            _busyDepth -= 1
            If _busyDepth > 0 Then Exit Sub
            ' Último End → invalidamos cualquier Tick pendiente del timer
            ' para evitar que pinte overlay tras el End por condiciones de
            ' carrera (Timer posteado pero aún no ejecutado).
            _showGeneration += 1
            ov = ExtraerOverlayYPararTimer_NoLock()
        End SyncLock
        ' The overlay is closed outside the lock. A synchronous Invoke waits for the UI
        ' thread, and the UI-thread handlers also take _sync.
        CerrarOverlayInstancia(ov, True)
    End Sub

    Public Sub CancelAndEnd()
        Dim ov As DodoWaitOverlay = Nothing
        Dim cts As CancellationTokenSource = Nothing
        SyncLock _sync
            _userCancelled = True
            cts = _cts
            ' Cortocircuito duro: la cuenta se resetea para que el próximo ciclo
            ' vuelva a 0.
            _busyDepth = 0
            ' Clearing the active set means a bar hidden later calls no End. A bar shown again
            ' starts a fresh Begin.
            _activePb.Clear()
            _showGeneration += 1
            ov = ExtraerOverlayYPararTimer_NoLock()
        End SyncLock
        CerrarOverlayInstancia(ov, True)
        ' Cancel runs last, outside the lock and after the overlay is gone. It can throw if
        ' RunAsync's Finally already disposed the source, and the Catch absorbs that.
        Try : cts?.Cancel() : Catch : End Try
    End Sub

    ''' <summary>
    ''' Cierre inmediato del overlay SIN tocar _busyDepth.
    '''
    ''' Invalida el Timer de mostrado igual que «End» normal para que no
    ''' reaparezca el overlay por un Tick ya posteado.
    ''' </summary>
    Public Sub EnsureOverlayClosed()
        Dim ov As DodoWaitOverlay = Nothing
        SyncLock _sync
            _showGeneration += 1
            ov = ExtraerOverlayYPararTimer_NoLock()
        End SyncLock
        CerrarOverlayInstancia(ov, True)
        ' Drenar la cola WinForms para que el Close/Invoke posteado ya no
        ' quede pendiente cuando acto seguido se abra una MessageBox o un
        ' form modal.
        Try : Application.DoEvents() : Catch : End Try
    End Sub

    ''' <summary>
    ''' Hard-reset total del kit de espera.
    ''' Cierra el overlay sincrónicamente, resetea el contador Begin/End
    ''' a 0 y vacía las ProgressBars activas.
    '''
    ''' PENSADO PARA usarse INMEDIATAMENTE antes de mostrar un messagebox,
    ''' diálogo modal, wizard, cuadro de entrada/salida... etc.
    '''
    ''' Diferencia vs. End():
    ''' End() decrementa _busyDepth y oculta el overlay solo cuando llega al 0.
    ''' PrepareForDialog() ignora el contador: asume que el caller sabe que está
    ''' dejando de ser responsable del ámbito y lo desmonta de golpe.
    ''' </summary>
    Public Sub PrepareForDialog()
        Dim ov As DodoWaitOverlay = Nothing
        SyncLock _sync
            _busyDepth = 0
            _activePb.Clear()
            _showGeneration += 1
            ov = ExtraerOverlayYPararTimer_NoLock()
        End SyncLock
        CerrarOverlayInstancia(ov, True)
        Try : Application.DoEvents() : Catch : End Try
    End Sub

    ''' <summary>
    ''' This is reset by the next first Begin and by every RunAsync start.
    ''' </summary>
    Public ReadOnly Property WasCancelled As Boolean
        Get
            SyncLock _sync
                Return _userCancelled
            End SyncLock
        End Get
    End Property

    Public Function SuppressBackground() As IDisposable
        Return NoOpScope.Instance
    End Function

    Private NotInheritable Class NoOpScope
        Implements IDisposable
        Public Shared ReadOnly Instance As New NoOpScope()
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ' ===================== RunAsync =====================

    Public Async Function RunAsync(ByVal owner As Form,
                                   ByVal mensaje As String,
                                   ByVal trabajo As Func(Of Task),
                                   Optional ByVal umbralMs As Integer = UmbralMsPorDefecto) As Task

        If trabajo Is Nothing Then Exit Function
        Await RunAsync(owner, mensaje, Function(ct As CancellationToken) trabajo(), umbralMs)

    End Function

    Public Async Function RunAsync(ByVal owner As Form,
                                   ByVal mensaje As String,
                                   ByVal trabajo As Func(Of CancellationToken, Task),
                                   Optional ByVal umbralMs As Integer = UmbralMsPorDefecto) As Task

        If trabajo Is Nothing Then Exit Function

        Dim cts As New CancellationTokenSource()
        SyncLock _sync
            ' Only one source is tracked. A RunAsync started while another runs takes over the
            ' Cancel button.
            _cts = cts
            _userCancelled = False
        End SyncLock

        Begin(If(mensaje, "Procesando…"), owner, umbralMs)
        Try
            Await trabajo.Invoke(cts.Token)
            ' Work that ignores the token and finishes normally after a cancel still ends as
            ' cancelled here.
            cts.Token.ThrowIfCancellationRequested()
        Catch ex As OperationCanceledException When cts.IsCancellationRequested
            SyncLock _sync
                _userCancelled = True
            End SyncLock
        Finally
            SyncLock _sync
                ' ReferenceEquals keeps a newer RunAsync's source from being cleared.
                If ReferenceEquals(_cts, cts) Then _cts = Nothing
            End SyncLock
            cts.Dispose()
            [End]()
            ' Tras cerrar la espera, se deja todo listo para que las
            ' ventanas modales que se abran a continuación se muestren limpias.
            PrepareForDialog()
        End Try

    End Function

    ''' <summary>
    ''' Ejecuta un trabajo que devuelve T y propaga el resultado al caller.
    ''' </summary>
    Public Async Function RunFuncAsync(Of T)(ByVal owner As Form,
                                             ByVal mensaje As String,
                                             ByVal trabajo As Func(Of T),
                                             Optional ByVal umbralMs As Integer = UmbralMsPorDefecto) As Task(Of T)


        ' With no work, the default value of T is returned.
        If trabajo Is Nothing Then Return Nothing
        Return Await RunFuncAsync(Of T)(owner, mensaje,
                                      Function(ct As CancellationToken) trabajo(), umbralMs)

    End Function

    ''' <summary>
    ''' Ejecuta en background un trabajo que devuelve T bajo la espera de IHM
    ''' y retorna su resultado al contexto que llama.
    ''' </summary>
    Public Async Function RunFuncAsync(Of T)(ByVal owner As Form,
                                 ByVal mensaje As String,
                                 ByVal trabajo As Func(Of CancellationToken, T),
                                 Optional ByVal umbralMs As Integer = UmbralMsPorDefecto) As Task(Of T)

        Dim res As T = Nothing
        Await RunAsync(owner, mensaje,
                Async Function(ct As CancellationToken) As Task
                    ' If cancelled, the task faults with a cancellation, and res keeps the
                    ' default value of T.
                    res = Await Task.Run(Function() trabajo(ct), ct)
                End Function, umbralMs)
        Return res

    End Function

    ' ===================== WatchProgressBar =====================

    Public Sub WatchProgressBar(ByVal pb As ProgressBar,
                                Optional ByVal owner As Form = Nothing,
                                Optional ByVal mensaje As String = "Procesando…")

        If pb Is Nothing OrElse pb.IsDisposed Then Exit Sub

        ' The identity hash does not depend on an overridden GetHashCode. Storing an Integer
        ' means the sets hold no reference to the control.
        Dim key As Integer = RuntimeHelpersHash(pb)

        SyncLock _sync
            ' Each bar is hooked only once. Discovery runs every second, and without this
            ' check the handlers would stack.
            If _watchedPb.Contains(key) Then Exit Sub
            _watchedPb.Add(key)
        End SyncLock

        Dim msg As String = If(String.IsNullOrWhiteSpace(mensaje), "Procesando…", mensaje)

        AddHandler pb.Disposed, Sub()
                                    Dim wasActive As Boolean
                                    SyncLock _sync
                                        _watchedPb.Remove(key)
                                        wasActive = _activePb.Remove(key)
                                    End SyncLock
                                    ' Disposing a visible bar balances the Begin it started.
                                    If wasActive Then [End]()
                                End Sub
        AddHandler pb.VisibleChanged, Sub(s, e2)
                                          Dim p As ProgressBar = TryCast(s, ProgressBar)
                                          If p Is Nothing OrElse p.IsDisposed Then Exit Sub
                                          ' Without an explicit owner, the form that contains
                                          ' the bar is used.
                                          Dim f As Form = If(owner, p.FindForm())
                                          If TypeOf f Is DodoWaitOverlay Then Exit Sub
                                          If p.Visible Then
                                              Dim added As Boolean
                                              ' Add returns False if the bar is already active, so
                                              ' repeated Visible=True does not Begin twice.
                                              SyncLock _sync : added = _activePb.Add(key) : End SyncLock
                                              If added Then Begin(msg, f)
                                          Else
                                              Dim removed As Boolean
                                              SyncLock _sync : removed = _activePb.Remove(key) : End SyncLock
                                              If removed Then [End]()
                                          End If
                                      End Sub

    End Sub

    ' ===================== Application-level modal guard =====================
    '
    ' Application.EnterThreadModal se dispara al abrir CUALQUIER Form modal
    ' en el hilo actual, sea MessageBox.Show o un ShowDialog cualquiera.
    ' LeaveThreadModal al cerrarlo. Permite un short-circuit global y
    ' uniforme: el overlay nunca tapa ninguna dialog modal,
    ' independientemente de quién la genere o cuándo.
    Private Sub OnEnterThreadModal(ByVal sender As Object, ByVal e As EventArgs)
        Dim ov As DodoWaitOverlay = Nothing
        SyncLock _sync
            _modalDepth += 1

            ' Se extrae la referencia del overlay bajo el lock y se cierra
            ' fuera de él.
            _busyDepth = 0
            _activePb.Clear()
            _showGeneration += 1
            ov = ExtraerOverlayYPararTimer_NoLock()
        End SyncLock
        CerrarOverlayInstancia(ov, True)
    End Sub

    Private Sub OnLeaveThreadModal(ByVal sender As Object, ByVal e As EventArgs)
        SyncLock _sync
            ' The modal depth never goes below 0. Leaving a modal does not reschedule the
            ' overlay.
            If _modalDepth > 0 Then _modalDepth -= 1
        End SyncLock

    End Sub

    ' ===================== Helpers privados del estado/overlay =====================

    Private Sub ProgramarMostrarOverlay_NoLock(ByVal umbralMs As Integer)
        If _tmrShow IsNot Nothing Then
            _tmrShow.Stop()
            _tmrShow.Dispose()
            _tmrShow = Nothing
        End If
        ' No arrancamos el temporizador si hay una ventana modal abierta.
        If _busyDepth > 0 AndAlso _modalDepth <= 0 Then
            _tmrShow = New System.Windows.Forms.Timer With {.Interval = Math.Max(1, umbralMs)}
            AddHandler _tmrShow.Tick, AddressOf OnShowTick
            _tmrShow.Start()
        End If
    End Sub

    Private Sub OnShowTick(ByVal sender As Object, ByVal e As EventArgs)
        Dim owner As Form = Nothing
        Dim msg As String = "Procesando…"
        Dim gen As Integer
        SyncLock _sync
            ' The timer is one-shot. It is stopped and disposed on its first Tick, so each
            ' Begin cycle makes at most one attempt to show the overlay.
            If _tmrShow IsNot Nothing Then
                _tmrShow.Stop()
                _tmrShow.Dispose()
                _tmrShow = Nothing
            End If
            If _busyDepth <= 0 OrElse _modalDepth > 0 Then Exit Sub
            If _overlay IsNot Nothing AndAlso Not _overlay.IsDisposed Then Exit Sub
            owner = ResolverOwner_NoLock()
            msg = _mensaje
            gen = _showGeneration
        End SyncLock
        Dim act = Sub()
                      Dim construido As DodoWaitOverlay = Nothing
                      SyncLock _sync
                          ' The action may run later through BeginInvoke. If End,
                          ' CancelAndEnd, PrepareForDialog or a modal opening ran in between,
                          ' the generation has moved on and nothing is shown. For example, the
                          ' Tick captures 3, End raises it to 4, and the posted action sees 4
                          ' ≠ 3 and exits.
                          If gen <> _showGeneration Then Exit Sub
                          ' The depth and modal state may also have changed since the Tick, so
                          ' they are checked again under the lock before anything is built.
                          If _busyDepth <= 0 OrElse _modalDepth > 0 Then Exit Sub
                          If _overlay IsNot Nothing AndAlso Not _overlay.IsDisposed Then Exit Sub
                          construido = New DodoWaitOverlay(msg)
                          construido.SetCancelarHandler(AddressOf CancelAndEnd)
                          _overlay = construido
                      End SyncLock
                      If construido IsNot Nothing Then construido.ShowOver(owner)
                  End Sub
        If owner IsNot Nothing AndAlso Not owner.IsDisposed Then
            ' For an owner on another thread, the action is posted. Otherwise it runs inline
            ' on the timer's thread.
            If owner.InvokeRequired Then owner.BeginInvoke(act) Else act()
        Else
            act()
        End If
    End Sub

    Private Function ResolverOwner_NoLock() As Form
        ' The order is the last owner passed to Begin, then the active form unless it is the
        ' overlay, then the first open Form_DodoMilenium, else Nothing.
        If _owner IsNot Nothing AndAlso Not _owner.IsDisposed Then Return _owner
        Try
            Dim afg As Form = Form.ActiveForm
            If afg IsNot Nothing AndAlso Not afg.IsDisposed AndAlso Not (TypeOf afg Is DodoWaitOverlay) Then Return afg
        Catch : End Try
        Try
            For Each f As Form In Application.OpenForms
                If f Is Nothing OrElse f.IsDisposed Then Continue For
                If TypeOf f Is Form_DodoMilenium Then Return f
            Next
        Catch : End Try
        Return Nothing
    End Function

    Private Function ExtraerOverlayYPararTimer_NoLock() As DodoWaitOverlay
        If _tmrShow IsNot Nothing Then
            _tmrShow.Stop()
            _tmrShow.Dispose()
            _tmrShow = Nothing
        End If
        Dim local = _overlay
        _overlay = Nothing
        ' An overlay that is already disposed is returned as Nothing, so callers do not touch
        ' it.
        If local Is Nothing OrElse local.IsDisposed Then Return Nothing
        Return local
    End Function

    Private Sub CerrarOverlayInstancia(ByVal ov As DodoWaitOverlay, ByVal sincrono As Boolean)
        If ov Is Nothing OrElse ov.IsDisposed Then Exit Sub
        Try
            Dim host = ov
            Dim act = Sub()
                          Try
                              If Not host.IsDisposed Then
                                  host.TopMost = False
                                  host.Hide()
                                  host.Close()
                                  host.Dispose()
                              End If
                          Catch
                          End Try
                      End Sub
            ' Without a created handle, the close runs on the calling thread. When sincrono is
            ' set, Invoke waits until the overlay is disposed.
            If host.IsHandleCreated AndAlso host.InvokeRequired Then
                If sincrono Then host.Invoke(act) Else host.BeginInvoke(act)
            Else
                act()
            End If
        Catch
        End Try
    End Sub

    Private Function RuntimeHelpersHash(ByVal pb As ProgressBar) As Integer
        Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(pb)
    End Function

End Module
