Imports System.Runtime.CompilerServices

''' <summary>
''' Estado global de SESIÓN: la fecha de trabajo es única para toda la sesión
''' y TODOS los formularios la respetan y permanecen SINCRONIZADOS.
'''
''' Al entrar en cada formulario, su DateTimePicker toma la fecha global. Si el
''' usuario cambia la fecha en el picker origen, se actualizan TODOS los pickers
''' que estén mostrando la fecha anterior, en cada formulario ya abierto; y los
''' que se abran después toman la nueva, porque la selección es global a la sesión.
''' </summary>
Public Module FechaTrabajoSesion

    ''' <summary>
    ''' Kept with no time of day in practice: every assignment goes through .Date, and the getter
    ''' strips the time again.
    ''' </summary>
    Private _fecha As Date = Date.Today
    Private _origen As DateTimePicker
    Private _installed As Boolean
    Private _aplicando As Boolean
    Private _discover As Timer

    ' Pickers ya tratados (descartados o aplicados), identificados por su
    ' identidad de objeto (RuntimeHelpers.GetHashCode). Cada picker recibe el
    ' valor por defecto UNA sola vez, en su primer tick de descubrimiento (en el
    ' momento en que su formulario ya está montado). Desde ese primer momento
    ' queda sincronizado con el resto de formularios.
    Private ReadOnly _vistos As New HashSet(Of Integer)(EqualityComparer(Of Integer).Default)
    ''' <summary>
    ''' Guards the working date, the origin and the seen set. Ticks and propagation run on the UI
    ''' thread; the lock only serializes access to the fields.
    ''' </summary>
    Private ReadOnly _sync As New Object()

    ''' <summary>Fecha de trabajo de la sesión (compartida por todos los formularios).</summary>
    Public Property FechaTrabajo As Date
        Get
            SyncLock _sync
                Return _fecha.Date
            End SyncLock
        End Get
        Set(value As Date)
            ' Only the day counts. Setting the same day at another hour returns early, so no sweep
            ' runs.
            Dim nueva As Date = value.Date
            Dim anterior As Date
            SyncLock _sync
                If nueva = _fecha.Date Then Return
                ' The previous day is the key for the sweep: only pickers still showing it are
                ' moved to the new day.
                anterior = _fecha.Date
                _fecha = nueva
            End SyncLock
            ' Propagarlo en vivo a TODOS los formularios abiertos.
            AplicarCambioAAbiertos(anterior, nueva)
        End Set
    End Property

    ''' <summary>Instala el descubrimiento periódico (una vez).</summary>
    Public Sub Install()
        ' Idempotent. The Tick and Interval members make this a Windows Forms timer, so ticks run
        ' on the UI thread and may touch controls. It is never stopped.
        SyncLock _sync
            If _installed Then Return
            _installed = True
            _discover = New Timer() With {.Interval = 800}
            AddHandler _discover.Tick, AddressOf OnDiscoverTick
            _discover.Start()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Marca un DateTimePicker como el picker "origen" del ajuste global: toma
    ''' su fecha y vigila su ValueChanged para propagar al resto.
    ''' </summary>
    Public Sub VincularOrigen(dtp As DateTimePicker)
        If dtp Is Nothing OrElse dtp.IsDisposed Then Return
        SyncLock _sync
            ' Detach the previous origin so that only one picker drives the session date.
            If _origen IsNot Nothing AndAlso Not ReferenceEquals(_origen, dtp) Then
                Try : RemoveHandler _origen.ValueChanged, AddressOf OnOrigenValueChanged : Catch : End Try
            End If
            _origen = dtp
            ' Assigned directly rather than through the setter, so open pickers are not swept to
            ' this date here.
            _fecha = dtp.Value.Date
            _vistos.Add(RuntimeHelpers.GetHashCode(dtp))
        End SyncLock
        ' Removing before adding keeps a repeated call on the same picker from attaching the
        ' handler twice.
        RemoveHandler dtp.ValueChanged, AddressOf OnOrigenValueChanged
        AddHandler dtp.ValueChanged, AddressOf OnOrigenValueChanged
        AddHandler dtp.Disposed, Sub()
                                     SyncLock _sync
                                         ' Clear the origin only if it is still this picker. A
                                         ' newer origin must survive the disposal of an old one.
                                         If ReferenceEquals(_origen, dtp) Then _origen = Nothing
                                     End SyncLock
                                 End Sub
    End Sub

    ''' <summary>
    ''' Asigna la fecha de trabajo a un DateTimePicker respetando su MinDate y
    ''' su MaxDate, sin tocar el picker ORIGEN del ajuste. Uso manual desde un
    ''' formulario.
    ''' </summary>
    Public Sub AplicarPorDefecto(dtp As DateTimePicker)
        If dtp Is Nothing OrElse dtp.IsDisposed Then Return
        If EsOrigen(dtp) Then Return
        Dim dia As Date = FechaTrabajo
        EstablecerValorSeguro(dtp, dia)
        ' Registrarlo: ya trae la fecha de trabajo y no hay que volver a descubrirlo.
        SyncLock _sync
            ' Marking it seen makes the discovery tick skip it, so the value set here is never
            ' re-evaluated.
            _vistos.Add(RuntimeHelpers.GetHashCode(dtp))
        End SyncLock
    End Sub

    Private Sub OnOrigenValueChanged(sender As Object, e As EventArgs)
        ' Ignore changes while EstablecerValorSeguro is writing a value.
        If _aplicando Then Return
        Dim dtp As DateTimePicker = TryCast(sender, DateTimePicker)
        If dtp Is Nothing OrElse dtp.IsDisposed Then Return
        FechaTrabajo = dtp.Value.Date    ' propaga al resto a través del setter
    End Sub

    ' Descubrimiento periódico (cada 800 ms): recorre TODOS los controles de los
    ' formularios abiertos y, a cada DateTimePicker nuevo, le aplica la fecha de
    ' trabajo UNA sola vez (lo marca tras procesarlo, con lo que deja de vigilarse).
    ' Cubre los formularios ya abiertos y los que abrirá el usuario.
    Private Sub OnDiscoverTick(sender As Object, e As EventArgs)
        Try
            Dim openForms() As Form = Nothing
            Try
                ' A snapshot array, so forms that open or close during the loop don't break
                ' enumeration.
                openForms = Application.OpenForms.Cast(Of Form)().ToArray()
            Catch
                Return
            End Try
            If openForms Is Nothing Then Return

            ' Read once per tick, so every picker found in this pass gets the same day.
            Dim fecha As Date = FechaTrabajo
            For Each frm As Form In openForms
                ' No tocar el popup de espera ni el splash.
                If frm Is Nothing OrElse frm.IsDisposed OrElse TypeOf frm Is DodoWaitOverlay OrElse TypeOf frm Is SplashDodoForm Then Continue For
                For Each dtp In EnumerarDateTimePickers(frm)
                    DescubrirYAplicarSiProcede(dtp, fecha)
                Next
            Next
        Catch
            ' descubrimiento tolerante a fallos
        End Try
    End Sub

    ' Trata un picker descubierto aplicándole la fecha de trabajo UNA vez. Si
    ' muestra la fecha del sistema o la fecha de trabajo se normaliza; si tiene
    ' otra fecha se respeta. Queda marcado como 'visto' y deja de vigilarse; al
    ' destruirse se olvida su marca.
    Private Sub DescubrirYAplicarSiProcede(dtp As DateTimePicker, fecha As Date)
        If dtp Is Nothing OrElse dtp.IsDisposed OrElse EsOrigen(dtp) Then Return
        Dim id As Integer = RuntimeHelpers.GetHashCode(dtp)
        Dim yaVisto As Boolean
        SyncLock _sync
            yaVisto = _vistos.Contains(id)
        End SyncLock
        If yaVisto Then Return

        Dim actual As Date = dtp.Value.Date
        ' Only pickers on today's date or the working date are overwritten. A picker preset to any
        ' other day, such as a month start, keeps its value but is still marked seen.
        If actual = Date.Today OrElse actual = fecha Then
            EstablecerValorSeguro(dtp, fecha)
        End If
        ' Marcado como evaluado (no se vuelve a mirar nunca más).
        SyncLock _sync
            _vistos.Add(id)
        End SyncLock
        ' Forgetting the id on dispose keeps a later picker with the same hash code from being
        ' skipped.
        AddHandler dtp.Disposed, Sub()
                                     SyncLock _sync
                                         _vistos.Remove(id)
                                     End SyncLock
                                 End Sub
    End Sub

    ' Sustituye la fecha ANTERIOR por la nueva en todos los DateTimePicker de los
    ' formularios abiertos que aún muestren la fecha vieja.
    Private Sub AplicarCambioAAbiertos(anterior As Date, nueva As Date)
        Try
            Dim openForms() As Form = Nothing
            Try
                openForms = Application.OpenForms.Cast(Of Form)().ToArray()
            Catch
                Return
            End Try
            If openForms Is Nothing Then Return

            For Each frm As Form In openForms
                ' Omitir el popup de espera y el splash.
                If frm Is Nothing OrElse frm.IsDisposed OrElse TypeOf frm Is DodoWaitOverlay OrElse TypeOf frm Is SplashDodoForm Then Continue For
                For Each dtp In EnumerarDateTimePickers(frm)
                    If EsOrigen(dtp) Then Continue For
                    If dtp Is Nothing OrElse dtp.IsDisposed Then Continue For
                    ' Pickers on another day stay as they are. All pickers visited here are marked
                    ' seen, so discovery never retouches them.
                    If dtp.Value.Date = anterior.Date Then
                        EstablecerValorSeguro(dtp, nueva)
                    End If
                    ' Quedan sincronizados: ya no hay que descubrirlos.
                    SyncLock _sync
                        _vistos.Add(RuntimeHelpers.GetHashCode(dtp))
                    End SyncLock
                Next
            Next
        Catch
            ' barrido tolerante a fallos
        End Try
    End Sub

    ' ¿Es el picker origen del ajuste global? Al origen nunca se le pisa la fecha.
    Private Function EsOrigen(dtp As DateTimePicker) As Boolean
        SyncLock _sync
            Return _origen IsNot Nothing AndAlso ReferenceEquals(_origen, dtp)
        End SyncLock
    End Function

    ' Deposita el día en el picker ajustándolo a su rango (MinDate/MaxDate).
    ' La hora se conserva.
    Private Sub EstablecerValorSeguro(dtp As DateTimePicker, dia As Date)
        If dtp Is Nothing OrElse dtp.IsDisposed Then Return
        Dim objetivo As Date = dia.Date
        Try
            ' Clamp to the control's range. A day before MinDate becomes MinDate's day.
            If objetivo < dtp.MinDate.Date Then objetivo = dtp.MinDate.Date
            If objetivo > dtp.MaxDate.Date Then objetivo = dtp.MaxDate.Date
            ' Nothing to write; marking it seen is enough.
            If dtp.Value.Date = objetivo Then
                ' Ya refleja la fecha de trabajo.
                SyncLock _sync
                    _vistos.Add(RuntimeHelpers.GetHashCode(dtp))
                End SyncLock
            Else
                _aplicando = True
                Try
                    ' The time of day is kept. A picker at 14:30 moves to the new day at 14:30,
                    ' unless that falls outside MinDate/MaxDate, where the limit itself is used.
                    Dim hora As TimeSpan = dtp.Value.TimeOfDay
                    Dim valor As Date = objetivo.Add(hora)
                    If valor > dtp.MaxDate Then valor = dtp.MaxDate
                    If valor < dtp.MinDate Then valor = dtp.MinDate
                    dtp.Value = valor
                Finally
                    _aplicando = False
                End Try
            End If
        Catch
            ' The Value setter throws for out-of-range values. The flag is reset and the picker
            ' keeps its previous value.
            _aplicando = False
            ' fecha no admitida por el control: se ignora
        End Try
    End Sub

    ' Enumeración recursiva de los DateTimePicker de un control y sus hijos,
    ' incluidos los que viven dentro de un Panel/GroupBox.
    Private Function EnumerarDateTimePickers(root As Control) As List(Of DateTimePicker)
        Dim list As New List(Of DateTimePicker)()
        Recolectar(root, list)
        Return list
    End Function

    Private Sub Recolectar(c As Control, list As List(Of DateTimePicker))
        If c Is Nothing Then Return
        Dim dtp As DateTimePicker = TryCast(c, DateTimePicker)
        If dtp IsNot Nothing Then list.Add(dtp)
        ' Depth-first over the whole tree, so pickers inside nested containers are found. The root
        ' itself is included.
        For Each child As Control In c.Controls
            Recolectar(child, list)
        Next
    End Sub

End Module
