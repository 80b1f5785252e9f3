Imports Org.BouncyCastle.Asn1
Imports OpenPop
Imports System.IO
Imports MySqlConnector
Imports System.Globalization
Imports System.ComponentModel

Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

    Private _moduloActual As String = "inicio"
    Private _grupoActividadFiltro As String = ""
    Private _nivelActividad As Integer = 0
    Private _claveActividad As String = ""
    Private _tituloNivelActividad As String = ""

    ''' <summary>
    ''' Stays empty unless Load assigns the project directory for one of its listed employee codes.
    ''' </summary>
    Public _ruta As String = ""
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    Public cadena_busqueda As String = ""
    Private _simulacionPermisosEtiqueta As String = ""
    Private _tituloVentanaBase As String = ""

    Public ReadOnly Property SimulacionPermisosActiva As Boolean
        Get
            Return _simulacionPermisosActiva
        End Get
    End Property

    Public ReadOnly Property SimulacionPermisosEtiqueta As String
        Get
            ' Returns "" instead of Nothing, so callers can use the label without a null check.
            Return If(_simulacionPermisosEtiqueta, "")
        End Get
    End Property

    ''' <summary>
    ''' Inicializa un nuevo formulario homes
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' If loading the icon fails, the error is swallowed so the form is still built with its
        ' default icon.
        Try
            Me.Icon = SolvirelUi.IconoAplicacion()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Creates the folder if it is missing and always appends "\" to the result, even when ruta
    ''' already ends with one.
    ''' </summary>
    Private Function Crear_directorio(ruta As String) As String
        If Not Directory.Exists(ruta) Then
            Directory.CreateDirectory(ruta)
        End If
        Return ruta & "\"
    End Function

    ''' <summary>
    ''' Unlike Crear_directorio, this rejects blank paths with InvalidOperationException and returns
    ''' the path without adding a separator.
    ''' </summary>
    Private Function Asegurar_directorio_salida(ruta As String) As String
        If String.IsNullOrWhiteSpace(ruta) Then
            Throw New InvalidOperationException("La ruta de salida no es válida.")
        End If

        If Not Directory.Exists(ruta) Then
            Directory.CreateDirectory(ruta)
        End If

        Return ruta
    End Function

    Private Sub DodoMilenium_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim cn As New Consultas(_asunto, _auth_id, _id_cliente)
        '----> buscamos el codigo/nombre de empleado para mostrarlo en labels
        Me.lb_cod_empleado.Text = _auth_id
        Me.lb_nombre_empleado.Text = fn.Consulta_string("SELECT nombre_completo FROM empleados WHERE cod_empleado = " & _auth_id, "nombre_completo")
        ' The employee list loads in the background while the rest of Load continues.
        Me.Cargar_empleados_worker.RunWorkerAsync()
        ' Only the first title is captured, so the base title survives later changes to Me.Text.
        If String.IsNullOrEmpty(_tituloVentanaBase) Then
            _tituloVentanaBase = Me.Text
        End If

        Dim codAuth As Integer
        ' _auth_id is a string; if it is not an integer, _authEsAdministrador keeps its previous
        ' value.
        If Integer.TryParse(If(_auth_id, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, codAuth) Then
            _authEsAdministrador = PermissionSimulacion.EmpleadoEsAdministrador(codAuth)
        End If

        Crear_directorio("C:\Solvirel_dodom\")

        'Copiar celda, fila o columna de DataGridView (clic derecho). Varios DataGridView: cada foco
        'activo registra qué grid se copia.
        Try
            ' A failure to set up the right-click copy menu does not stop the form from loading.
            DataGridViewMenuCopiar.RegistrarSeguimientoFormularios()
            DataGridViewMenuCopiar.AdjuntarEnContenedor(Me)
        Catch
        End Try

        ' For these three employee codes, _ruta becomes the project folder; for every other code
        ' it stays "".
        If _auth_id = 13097 Or _auth_id = 5541 Or _auth_id = 5647 Then
            _ruta = Crear_directorio("C:\Solvirel_dodom\Proyecto_completo\")
        End If

        Dim sql_todos_datos As String
        ' External users get a query for their one fixed subject; everyone else gets the subjects
        ' visible to the effective employee code, which may be a simulated one.
        If _es_usuario_externo Then
            sql_todos_datos = "SELECT id_asunto AS id, asunto AS cod FROM asuntos WHERE id_asunto = " & IdAsuntoUsuarioExterno.ToString(CultureInfo.InvariantCulture) & ";"
        Else
            sql_todos_datos = cn.SqlAsuntosVisiblesEmpleado(CodEmpleadoParaAsuntosVisibles())
        End If
        todos_datos = fn.consulta_lista_string(sql_todos_datos)
        ' The Empleado built from the subject list supplies the text-changed and click handlers
        ' that filter tb_asunto.
        _empleadoAsuntosUi = New Empleado(_auth_id, todos_datos, Now)
        'Controles
        If Not _es_usuario_externo Then
            AddHandler tb_asunto.TextChanged, AddressOf _empleadoAsuntosUi.tb_TextChanged
            AddHandler tb_asunto.Click, AddressOf _empleadoAsuntosUi.input_Click
            AddHandler lbx_asuntos.KeyUp, AddressOf Lbx_asuntos_KeyUp
            AddHandler lbx_asuntos.Click, AddressOf Lbx_asuntos_Click
        Else
            tb_asunto.ReadOnly = True
            lbx_asuntos.Visible = False
        End If
        AddHandler tb_asunto.LostFocus, AddressOf cambio_de_asunto

        If Not _es_usuario_externo Then
            tb_asunto.Focus()
        End If

        Try
            If dtp_fecha IsNot Nothing Then
                ' Makes dtp_fecha the source of the session's work date; any failure is ignored.
                FechaTrabajoSesion.VincularOrigen(dtp_fecha)
            End If
        Catch
        End Try
    End Sub

    Private Sub DodoMilenium_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' BeginInvoke queues each call to run after Shown returns, in the order posted: shell,
        ' automation host, then subject initialization.
        Me.BeginInvoke(CType(Sub()
                                 AsegurarShellSolvirel()
                             End Sub, MethodInvoker))
        Me.BeginInvoke(CType(Sub()
                                 IniciarLorneRelAutomationHost()
                             End Sub, MethodInvoker))

        If _es_usuario_externo Then
            Me.BeginInvoke(CType(Sub()
                                     InicializarAsuntoUsuarioExterno()
                                 End Sub, MethodInvoker))
            ' Returning here means InicializarAsuntoPreferido is never queued for external users.
            Return
        End If

        Me.BeginInvoke(CType(Sub()
                                 InicializarAsuntoPreferido()
                             End Sub, MethodInvoker))
    End Sub

    Private Sub IniciarLorneRelAutomationHost()
        ' Repeated calls do nothing once a host exists, and the host is only created with the
        ' enqueue permission and a positive numeric employee code.
        If _lorneRelAutomation IsNot Nothing Then Return
        If Not PermissionGuard.TienePermiso(_permisos, "acceso_form_lornerel_encolar_informes") Then Return

        Dim empleado As Integer
        If Not Integer.TryParse(If(_auth_id, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, empleado) OrElse empleado <= 0 Then Return

        Try
            ' Any exception while starting the robot or host is swallowed, so the form keeps
            ' working without automation.
            LorneRel_RobotLauncher.AsegurarRobotDisponible(False)
            _lorneRelAutomation = New LorneRel_AutomationHost(Me, empleado)
            _lorneRelAutomation.Iniciar()
        Catch
        End Try
    End Sub

    Private Sub DodoMilenium_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' The host is disposed and the field cleared so a later check sees no host.
            If _lorneRelAutomation IsNot Nothing Then
                _lorneRelAutomation.Dispose()
                _lorneRelAutomation = Nothing
            End If
        Catch
        End Try
    End Sub

    Private Sub InicializarAsuntoUsuarioExterno()
        ' The external query returns at most one row; if it returns none, the user is warned and
        ' no subject is activated.
        If todos_datos Is Nothing OrElse todos_datos.Count = 0 Then
            MessageBox.Show("No se encontró el asunto " & IdAsuntoUsuarioExterno.ToString(CultureInfo.InvariantCulture) & " asignado a usuarios externos.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        tb_asunto.Text = todos_datos(0)
        ActivarAsunto(IdAsuntoUsuarioExterno)
    End Sub

    Private Sub InicializarAsuntoPreferido()
        ' Does nothing if a subject is already active, so this cannot override a selection made
        ' earlier.
        If _es_usuario_externo OrElse _asunto > 0 Then Return

        If todos_datos Is Nothing OrElse todos_datos.Count = 0 Then
            If tb_asunto IsNot Nothing Then
                tb_asunto.ResetText()
                tb_asunto.Focus()
            End If
            Return
        End If

        Dim idAsuntoInicial As Integer = 0
        Dim etiquetaPreferida As String = Nothing

        ' A single visible subject is chosen automatically. With several, the saved StrAsunto is
        ' used only if it still appears in the list; for example, "42" with "(42) Obra" in the
        ' list activates 42.
        If todos_datos.Count = 1 Then
            etiquetaPreferida = todos_datos(0)
            idAsuntoInicial = ExtraerIdDesdeEtiquetaAsunto(etiquetaPreferida)
        Else
            Dim idPreferido As Integer = 0
            If My.Settings.ChkAsunto Then
                If Integer.TryParse(If(My.Settings.StrAsunto, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, idPreferido) AndAlso idPreferido > 0 Then
                    etiquetaPreferida = BuscarEtiquetaAsuntoEnLista(idPreferido)
                    If Not String.IsNullOrEmpty(etiquetaPreferida) Then
                        idAsuntoInicial = idPreferido
                    End If
                End If
            End If
        End If

        If idAsuntoInicial > 0 Then
            If Not String.IsNullOrEmpty(etiquetaPreferida) Then
                tb_asunto.Text = etiquetaPreferida
            End If
            ActivarAsunto(idAsuntoInicial)
            Return
        End If

        ' With no usable subject, the box is cleared and focused so the user can pick one.
        tb_asunto.ResetText()
        tb_asunto.Focus()
    End Sub

    ''' <summary>
    ''' Reads the number between the first "(" and the first ")", or the whole text if there are no
    ''' parentheses. For example, "(42) Obra" gives pOpen=1, pClose=3 and "42", so 42. "Obra" gives
    ''' 0, and ")x(" gives 0 because pClose &lt; pOpen.
    ''' </summary>
    Private Shared Function ExtraerIdDesdeEtiquetaAsunto(etiqueta As String) As Integer
        Dim s = If(etiqueta, "").Trim()
        If s.Length = 0 Then Return 0

        Dim candidata As String
        If s.Contains("(") AndAlso s.Contains(")") Then
            Dim pOpen = s.IndexOf("("c) + 1
            Dim pClose = s.IndexOf(")"c)
            If pClose <= pOpen Then Return 0
            candidata = s.Substring(pOpen, pClose - pOpen)
        Else
            candidata = s
        End If

        Dim idAsunto As Integer
        If Integer.TryParse(candidata.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, idAsunto) Then
            Return idAsunto
        End If

        Return 0
    End Function

    Private Function BuscarEtiquetaAsuntoEnLista(idAsunto As Integer) As String
        If idAsunto <= 0 OrElse todos_datos Is Nothing Then Return Nothing

        ' First checks the fast ordinal prefix "(42) ", then falls back to parsing each label, so
        ' labels without the trailing space still match; the first match wins.
        Dim prefijo = "(" & idAsunto.ToString(CultureInfo.InvariantCulture) & ") "
        For Each item In todos_datos
            If item Is Nothing Then Continue For
            If item.StartsWith(prefijo, StringComparison.Ordinal) Then Return item

            Dim idAsuntoItem = ExtraerIdDesdeEtiquetaAsunto(item)
            If idAsuntoItem = idAsunto Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    Private Function CodEmpleadoParaAsuntosVisibles() As Integer
        ' A simulated employee code takes precedence over the real one; a non-numeric _auth_id
        ' gives 0.
        If _simulacionCodEmpleadoAsuntos > 0 Then

            Return _simulacionCodEmpleadoAsuntos
        End If
        Dim codAuth As Integer
        If Integer.TryParse(If(_auth_id, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, codAuth) Then

            Return codAuth
        End If
        Return 0
    End Function

    Private Function EmpleadoPuedeActivarAsunto(idAsunto As Integer) As Boolean
        Dim cn As New Consultas(_asunto, _auth_id, _id_cliente)
        ' Uses the same effective employee code as the subject list built in Load.
        Return cn.EmpleadoPuedeVerAsunto(CodEmpleadoParaAsuntosVisibles(), idAsunto)
    End Function

    ''' <summary>
    ''' Activa el asunto seleccionado, cargando la interfaz de acuerdo al asunto.
    ''' </summary>
    ''' <param name="nuevoAsunto">Asunto a activar dentro del formulario</param>
    ''' 
    Private Sub ActivarAsunto(nuevoAsunto As Integer)
        If nuevoAsunto <= 0 Then Return

        ' External users skip this check because their only subject is fixed.
        If Not _es_usuario_externo AndAlso Not EmpleadoPuedeActivarAsunto(nuevoAsunto) Then
            MessageBox.Show(Me, "No tiene permiso para el asunto " & nuevoAsunto.ToString(CultureInfo.InvariantCulture) & ".", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_cliente As String = fn.Consulta_string("SELECT id_cliente FROM DodoM_contrato_cliente WHERE f_eliminar IS NULL AND id_asunto = " & nuevoAsunto.ToString(CultureInfo.InvariantCulture), "id_cliente")

        ' Without an active contract client, the method returns before the form or settings
        ' change.
        If String.IsNullOrEmpty(id_cliente) Then
            Return
        End If

        'Buscamos el nombre del cliente en la base de datos, y lo asignamos al botón.
        bt_cliente.Name = id_cliente
        bt_cliente.Text = fn.Consulta_string("SELECT cliente FROM clientes WHERE id_cliente = " & id_cliente, "cliente")
        bt_cliente.Visible = True
        _id_cliente = id_cliente
        ' "Leer Excel" imports into the active asunto, so the header button (disabled in the
        ' designer) works once there is one.
        Bt_leer_excel.Enabled = True

        ' Removes the previous subject's group boxes from the layout before the new ones are
        ' loaded.
        For Each item In fn.ObtenerControles(Of GroupBox)(tlp_DodoMilenium)
            tlp_DodoMilenium.Controls.Remove(item)
        Next

        ' Saving the subject as preferred lets InicializarAsuntoPreferido restore it on the next
        ' launch; a failed save is ignored.
        My.Settings.ChkAsunto = True
        My.Settings.StrAsunto = nuevoAsunto.ToString(CultureInfo.InvariantCulture)
        Try
            My.Settings.Save()
        Catch
        End Try

        _asunto = nuevoAsunto

        Dim etiquetaFormateada = BuscarEtiquetaAsuntoEnLista(nuevoAsunto)
        tb_asunto.Text = If(String.IsNullOrEmpty(etiquetaFormateada), nuevoAsunto.ToString(CultureInfo.InvariantCulture), etiquetaFormateada)

        ' Names are collected first so closing forms does not change OpenForms while it is being
        ' enumerated; ?. covers forms already gone by the time of lookup.
        If My.Application.OpenForms.Count <> 1 Then
            Dim nombresFormularios As New List(Of String)
            For Each form As Form In My.Application.OpenForms
                If form.Name <> "Form_DodoMilenium" AndAlso form.Name <> "Panel_Inicio" AndAlso form.Name <> "HorasEmpleados" Then
                    nombresFormularios.Add(form.Name) ' Agregar el nombre del formulario a la lista
                End If
            Next
            For Each nombreFormulario In nombresFormularios
                My.Application.OpenForms(nombreFormulario)?.Close()
            Next
        End If

        MostrarHomeTrasAsunto()

        ' Picks the lowest id_subasunto whose subasunto is 0; the value may be empty when there is
        ' no such row.
        Dim id_subasunto As String = fn.Consulta_string("SELECT id_subasunto FROM subasuntos WHERE subasunto = 0 AND id_asunto = " & _asunto & " ORDER BY id_subasunto ASC LIMIT 1", "id_subasunto")
        Subasuntos(_asunto, id_subasunto)
    End Sub

    Private Sub DodoMilenium_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim cn As New Conexion(Nothing)
        ' Opens the connection only when needed before the exit-time update below.
        If Not cn.IsOpen Then
            cn.AbrirConexion(True)
        End If
        Dim etiquetaResuelta As String = fn.dato_campo_requerido(tb_asunto)
        Dim idAsunto As Integer = 0
        If etiquetaResuelta Is Nothing Then etiquetaResuelta = ""
        ' Tries the field value as a plain number first, then the "(id) ..." label, and finally
        ' the active _asunto, so the saved preference reflects the last subject shown.
        If Not Integer.TryParse(etiquetaResuelta.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, idAsunto) OrElse idAsunto <= 0 Then
            idAsunto = ExtraerIdDesdeEtiquetaAsunto(If(tb_asunto.Text, ""))
        End If
        If idAsunto <= 0 AndAlso _asunto > 0 Then
            idAsunto = _asunto
        End If
        If idAsunto > 0 Then
            My.Settings.ChkAsunto = True
            My.Settings.StrAsunto = idAsunto.ToString(CultureInfo.InvariantCulture)
            Try
                My.Settings.Save()
            Catch
            End Try
            _asunto = idAsunto
        End If

        ' Stamps the exit time on this session's access record, identified by id_acceso.
        Dim sql_editar = "UPDATE gstpr_acceso SET fecha_salida= Now() WHERE id_acceso = " & id_acceso

        cn.ManipuladorDatos(sql_editar)
        cn.CerrarConexion()
        ' Ends the UI thread's message loop, so closing this form ends the session.
        Application.ExitThread()
    End Sub

    Private Sub Cargar_empleados_worker_DoWork(sender As Object, e As DoWorkEventArgs) Handles Cargar_empleados_worker.DoWork
        ' SuppressBackground is held for the whole load and released when Using exits, even on
        ' error.
        Using UiWait.SuppressBackground()
            Dim em As New Empleado(_auth_id, todosEmpleados, dtp_fecha.Value)
            Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
            todosEmpleados = em.getEmpleados
            Dim fns As New Funciones(todosEmpleados)
        End Using
    End Sub
End Class
