' Opens the tool windows reachable from the main form and holds helpers for Excel import, a
' data-quality query and read-only previews. Each opener first asks ValidarPermisoFormulario with
' a permission slug and stops on False. Several then require a positive numeric subject in
' _asunto. Most reuse a window already found by Name in Application.OpenForms; otherwise they
' build one from the subject, user, client or permission values kept on this form. The Excel
' import runs in two steps: a button adds a temporary file-type combo, and leaving that combo
' removes it and imports the chosen file.
Imports System.Globalization
Partial Public Class Form_DodoMilenium
    Inherits Form

#Region "Control de acceso a formularios segun permisos (recuperados al iniciar sesion)"


    ''' <summary>
    ''' Opens the supports management screen through a Funciones instance bound to the current
    ''' subject, user and client. Both permission collections are copied onto it before
    ''' abrir_gestion_soportes runs, with this form as the sender.
    ''' </summary>
    Public Sub Abrir_form_gestion_soportes()
        If ValidarPermisoFormulario("acceso_form_gestion_soportes") = False Then
            Return
        End If

        Dim form_soportes As New Funciones(_asunto, _auth_id, Me._id_cliente)
        form_soportes._permisos = Me._permisos
        form_soportes._permisos_cptcn = Me._permisos_cptcn

        form_soportes.abrir_gestion_soportes(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Follows the same route as Abrir_form_gestion_soportes and ends in abrir_gestion_circuitos.
    ''' Nothing here checks whether that screen is already open.
    ''' </summary>
    Public Sub Abrir_form_gestion_circuitos()
        If ValidarPermisoFormulario("acceso_form_gestion_circuitos") = False Then
            Return
        End If

        Dim form_gestion_circuitos As New Funciones(_asunto, _auth_id, Me._id_cliente)
        form_gestion_circuitos._permisos = Me._permisos
        form_gestion_circuitos._permisos_cptcn = Me._permisos_cptcn

        form_gestion_circuitos.abrir_gestion_circuitos(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The signature fits an event handler, but sender and e are never read, so the method can also
    ''' be called directly with any values.
    ''' </summary>
    Public Sub Abrir_form_homologacion_soldadores(sender As Object, e As EventArgs)
        If ValidarPermisoFormulario("acceso_form_homologacionsoldadoresform") = False Then
            Return
        End If

        ' A non-numeric subject returns silently with no message. Zero or negative numbers are not
        ' rejected here, unlike the later openers.
        If Not IsNumeric(_asunto) Then Exit Sub

        Dim f_copia_seguridad As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim formname As String = "HomologacionSoldadoresForm"

        ' The open check goes through Funciones by form name. When it reports the form as open,
        ' the loop below activates the first entry in Application.OpenForms whose Name equals
        ' formname, and does nothing if no entry matches.
        If Not f_copia_seguridad.existe_formulario_abierto(formname) Then
            Dim f_tendido_tendido As HomologacionSoldadoresForm
            f_tendido_tendido = New HomologacionSoldadoresForm(_asunto, _auth_id, _id_cliente)
            f_tendido_tendido.Show()
        Else
            For Each frm As Form In Application.OpenForms
                If frm.Name = formname Then
                    frm.Activate()
                    Exit For
                End If
            Next
        End If

    End Sub

    Public Sub Abrir_form_lornerel_importacion()
        If ValidarPermisoFormulario("acceso_form_lornerel_resumenimportacionform") = False Then
            Return
        End If

        ' Comprobamos si el form ya esta abierto
        Dim f_comprobar As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim formname = "LorneRel_ResumenImportacionForm"
        If Not f_comprobar.existe_formulario_abierto(formname) Then
            Dim conn As Conexion = New Conexion(Nothing)
            ' The import object gets a new Conexion, the subject as text, the user and the client.
            ' It is fully configured before the summary form receives it, because the form is
            ' built from it.
            Dim importDatos As importacion_datos_cliente = New importacion_datos_cliente(conn, _asunto.ToString(), _auth_id, Me._id_cliente)
            importDatos.SoloGenerarSqlControlIdsTrasFase1 = False

            ' Mostrar el formulario
            Dim Resumen_Importacion_LorneRel As New LorneRel_ResumenImportacionForm(importDatos)
            ' The activation loop below matches on Name, so without this assignment a later call
            ' could not find and activate this window.
            Resumen_Importacion_LorneRel.Name = formname
            Resumen_Importacion_LorneRel.Show()
        Else
            ' Activar los formularios ya abierta del mismo tipo
            For Each frm As Form In Application.OpenForms
                If frm.Name = formname Then
                    frm.Activate()
                    Exit For
                End If
            Next
        End If


    End Sub

    Public Sub Abrir_form_lornerel_credenciales()
        If ValidarPermisoFormulario("acceso_form_porcentajeend_marcaje") = False Then
            Return
        End If

        ' Using disposes the dialog once ShowDialog returns, because a form shown modally is only
        ' hidden, not disposed, when it closes. Only the user id is passed to it.
        Using f_lornerel_auth As New LorneRel_CredencialesForm(_auth_id)
            f_lornerel_auth.ShowDialog(Me)
        End Using
    End Sub

    Public Sub Abrir_form_lornerel_encolar_informes()
        If ValidarPermisoFormulario("acceso_form_lornerel_encolar_informes") = False Then
            Return
        End If

        ' OrElse short-circuits, so CInt only runs on values that IsNumeric accepted. A subject
        ' such as "0" or "-3" gets the message and nothing opens.
        If Not IsNumeric(_asunto) OrElse CInt(_asunto) <= 0 Then
            MessageBox.Show(Me, "Seleccione un asunto válido antes de encolar informes LorneRel.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim formName As String = "LorneRel_ColaSubidaForm"

        ' This reuse pattern is shared by the next openers. The first form with this Name that is
        ' not disposed is restored if minimized, then activated and brought to front. The method
        ' then returns, so no second instance is created.
        For Each frm As Form In Application.OpenForms
            If frm.Name = formName AndAlso Not frm.IsDisposed Then
                If frm.WindowState = FormWindowState.Minimized Then
                    frm.WindowState = FormWindowState.Normal
                End If

                frm.Activate()
                frm.BringToFront()
                Return
            End If
        Next

        ' The new window gets the subject, the user and this form's permission collection. It is
        ' named so that the loop above finds it on the next call.
        Dim f_LorneRel_ColaSubida As New LorneRel_ColaSubidaForm(_asunto, _auth_id, _permisos)
        f_LorneRel_ColaSubida.Name = formName
        f_LorneRel_ColaSubida.Show()
    End Sub

    ''' <summary>
    ''' Uses the same permission, subject validation and single-instance steps as
    ''' Abrir_form_lornerel_encolar_informes, applied to LorneRel_ColaUnionForm.
    ''' </summary>
    Public Sub Abrir_form_lornerel_crear_uniones()
        If ValidarPermisoFormulario("acceso_form_lornerel_crear_uniones") = False Then
            Return
        End If

        If Not IsNumeric(_asunto) OrElse CInt(_asunto) <= 0 Then
            MessageBox.Show(Me, "Seleccione un asunto válido antes de crear uniones en LorneRel.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim formName As String = "LorneRel_ColaUnionForm"

        For Each frm As Form In Application.OpenForms
            If frm.Name = formName AndAlso Not frm.IsDisposed Then
                If frm.WindowState = FormWindowState.Minimized Then
                    frm.WindowState = FormWindowState.Normal
                End If

                frm.Activate()
                frm.BringToFront()
                Return
            End If
        Next

        Dim f_LorneRel_ColaUnion As New LorneRel_ColaUnionForm(_asunto, _auth_id, _permisos)
        f_LorneRel_ColaUnion.Name = formName
        f_LorneRel_ColaUnion.Show()
    End Sub

    ''' <summary>
    ''' Validates and reuses like the queue openers, but also passes a client number derived from
    ''' _id_cliente.
    ''' </summary>
    Public Sub Abrir_form_informe_visual_remesa()
        If ValidarPermisoFormulario("acceso_form_informe_visual_remesa") = False Then
            Return
        End If

        If Not IsNumeric(_asunto) OrElse CInt(_asunto) <= 0 Then
            MessageBox.Show(Me, "Seleccione un asunto válido antes de abrir Informes Visual por remesa.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim formName As String = "InformeVisualRemesaForm"

        For Each frm As Form In Application.OpenForms
            If frm.Name = formName AndAlso Not frm.IsDisposed Then
                If frm.WindowState = FormWindowState.Minimized Then
                    frm.WindowState = FormWindowState.Normal
                End If

                frm.Activate()
                frm.BringToFront()
                Return
            End If
        Next

        Dim numeroCliente As Integer
        ' Nothing becomes an empty string, and the value is trimmed and parsed with the invariant
        ' culture. When parsing fails, numeroCliente stays 0, so " 42 " gives 42 while "abc" or
        ' Nothing gives 0.
        Integer.TryParse(If(_id_cliente, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, numeroCliente)
        Dim f_InformeVisualRemesa As New InformeVisualRemesaForm(_asunto, _auth_id, numeroCliente)
        f_InformeVisualRemesa.Name = formName
        f_InformeVisualRemesa.Show()
    End Sub

    Public Sub Abrir_form_rechazos_soldadores()
        If ValidarPermisoFormulario("acceso_form_rechazos_soldadores") = False Then
            Return
        End If

        If Not IsNumeric(_asunto) OrElse CInt(_asunto) <= 0 Then
            MessageBox.Show(Me, "Seleccione un asunto válido antes de abrir Rechazos de soldadores.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim formName As String = "RechazosSoldadoresForm"

        For Each frm As Form In Application.OpenForms
            If frm.Name = formName AndAlso Not frm.IsDisposed Then
                If frm.WindowState = FormWindowState.Minimized Then
                    frm.WindowState = FormWindowState.Normal
                End If

                frm.Activate()
                frm.BringToFront()
                Return
            End If
        Next

        Dim numeroCliente As Integer = 0
        ' This parse uses the current culture. NumberStyles.Integer still allows surrounding white
        ' space, so " 42 " gives 42. Nothing or non-numeric text leaves 0.
        Integer.TryParse(Convert.ToString(_id_cliente), numeroCliente)
        Dim f_RechazosSoldadores As New RechazosSoldadoresForm(_asunto, _auth_id, numeroCliente)
        f_RechazosSoldadores.Name = formName
        f_RechazosSoldadores.Show()
    End Sub

    Public Sub Abrir_form_nde_field()
        If ValidarPermisoFormulario("acceso_form_nde_field") = False Then
            Return
        End If

        If Not IsNumeric(_asunto) OrElse CInt(_asunto) <= 0 Then
            MessageBox.Show(Me, "Seleccione un asunto válido antes de abrir la tabla NDE Field.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim formName As String = "NdeFieldForm"

        For Each frm As Form In Application.OpenForms
            If frm.Name = formName AndAlso Not frm.IsDisposed Then
                If frm.WindowState = FormWindowState.Minimized Then
                    frm.WindowState = FormWindowState.Normal
                End If

                frm.Activate()
                frm.BringToFront()
                Return
            End If
        Next

        ' Only the subject and user are passed to this form, with no client number or permissions.
        Dim f_NdeFieldForm As New NdeFieldForm(_asunto, _auth_id)
        f_NdeFieldForm.Name = formName
        f_NdeFieldForm.Show()
    End Sub

    Public Sub Abrir_form_lornerel_robot_install()
        ' Installing the robot is gated by the same permission as queuing LorneRel reports.
        If ValidarPermisoFormulario("acceso_form_lornerel_encolar_informes") = False Then
            Return
        End If

        ' Only the permission check runs before this call. No subject is required, unlike the
        ' other openers in this region.
        LorneRel_RobotLauncher.GuiarInstalacionRobot(Me)
    End Sub

#End Region

#Region "Acceso a modulos/tablas/funciones"

    ''' <summary>
    ''' Every opener in this file calls this first and returns when it yields False. It passes this
    ''' form's permission collection, the slug and this form to PermissionGuard, and returns that
    ''' answer unchanged.
    ''' </summary>
    Private Function ValidarPermisoFormulario(slugPermiso As String) As Boolean
        Return PermissionGuard.ValidarPermisoFormulario(_permisos, slugPermiso, Me)
    End Function

#End Region

    ''' <summary>
    ''' Builds a temporary combo of importable file types from DodoM_ImportarExcel_tiposFicheros and
    ''' adds it to the header layout. The choice is processed only when the combo loses focus, in
    ''' seleccionar_tipo_fichero_subir.
    ''' </summary>
    Private Sub Bt_leer_excel_Click(sender As Object, e As EventArgs) Handles Bt_leer_excel.Click
        Dim f As New Funciones(Me._asunto, _auth_id, Me._id_cliente)
        Dim dt = f.Consulta_datatable("SELECT id_tipo_fichero_subir as id, cod_tipo_fichero_subir as cod FROM DodoM_ImportarExcel_tiposFicheros ")

        'creamos un cb que se rellena desde el datatable, con id y cod
        Dim cb_subir_fichero As New ComboBox
        cb_subir_fichero = f.crear_cuadro_herramienta(1, "cb_subir_fichero", "", 0, 1)
        AddHandler cb_subir_fichero.LostFocus, AddressOf Me.seleccionar_tipo_fichero_subir
        Tlp_encabezado.Controls.Add(cb_subir_fichero, 0, 2)
        Tlp_encabezado.SetColumnSpan(cb_subir_fichero, 2)

        ' cod is displayed and id becomes SelectedValue, which the LostFocus handler reads as the
        ' file type id.
        f.cargar_combobox2(cb_subir_fichero, dt, "cod", "id")

        ' Starting with no selection means that leaving the combo without picking an item leads to
        ' no import.
        cb_subir_fichero.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Runs once per combo. It reads the choice, removes and disposes the combo, and then registers
    ''' and imports the chosen file type through LeerFicherosExcel.
    ''' </summary>
    Public Sub seleccionar_tipo_fichero_subir(sender As Object, e As EventArgs)
        Dim f As New LeerFicherosExcel(Me._auth_id, Me._id_cliente, Me._asunto)
        Dim array_datos_fichero As List(Of Hashtable) = New List(Of Hashtable)()

        Dim fichero_Subido As Boolean = False
        Dim n_seleccionado As Integer = -1
        Dim texto_seleccionado As String = ""

        'capturamos el nombre del tipo de fichero seleccionado, el id y lo mandamos a funcion que lee el excel
        Dim cb_sendO As New ComboBox()
        cb_sendO = sender

        ' This relies on implicit conversion. With no item chosen, SelectedValue is Nothing, which
        ' converts to 0 and skips the import below. A type whose id is 0 is skipped in the same
        ' way.
        n_seleccionado = cb_sendO.SelectedValue
        texto_seleccionado = cb_sendO.Text()

        ' The value and text are read before the combo is removed. Unhooking the handler stops it
        ' from running again for the same combo if focus moves during removal.
        Tlp_encabezado.Controls.Remove(cb_sendO)
        RemoveHandler cb_sendO.LostFocus, AddressOf Me.seleccionar_tipo_fichero_subir
        ' Disposal is posted with BeginInvoke so it runs after the current LostFocus event
        ' finishes, rather than tearing the control down while its own event is still being
        ' raised.
        Me.BeginInvoke(New MethodInvoker(AddressOf cb_sendO.Dispose))

        If n_seleccionado <> 0 Then
            array_datos_fichero = f.RegistrarFichero(n_seleccionado, texto_seleccionado) 'devuelve un array con los datos del fichero, cod_tipo_fichero, ruta del fichero, primera fila y las cabeceras.

            ' The import only runs when RegistrarFichero returned file data. An empty list, or none
            ' when the user cancels, is reported as no file imported.
            If array_datos_fichero IsNot Nothing AndAlso array_datos_fichero.Count > 0 Then
                fichero_Subido = f.importarfichero(array_datos_fichero)
            End If

            ' Any outcome other than True, including the case where no file data came back,
            ' reports that no files were imported.
            If fichero_Subido = True Then
                MsgBox("El fichero se ha importado correctamente")
            Else
                MsgBox("No se han importado ficheros")
            End If

        End If

    End Sub
    ''' <summary>
    ''' Delegates to Abrir_form_Configurar_Asunto. No permission check is made here.
    ''' </summary>
    Private Sub bt_configurar_Click(sender As Object, e As EventArgs) Handles bt_configurar.Click
        Abrir_form_Configurar_Asunto()
    End Sub

    ''' <summary>
    ''' Hides lbx_asuntos when it is visible and the mouse pointer is outside it.
    ''' Control.MousePosition is in screen coordinates, so it is converted to the list's client
    ''' coordinates before the test against ClientRectangle.
    ''' </summary>
    Private Sub cambio_de_asunto(sender As Object, e As EventArgs)
        If lbx_asuntos IsNot Nothing AndAlso lbx_asuntos.Visible Then
            Dim posicionCursor As Point = lbx_asuntos.PointToClient(Control.MousePosition)
            If Not lbx_asuntos.ClientRectangle.Contains(posicionCursor) Then
                lbx_asuntos.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns one row per joint of the current subject whose characteristic data is incomplete,
    ''' with the most missing fields first. The connection is opened here and closed in Finally
    ''' whatever happens.
    ''' </summary>
    Private Function EjecutarConsulta_mando_uniones_datos_incompletos() As DataTable
        ' Returned empty when no joint qualifies. In the query, area falls back from unit code to
        ' location code to ''. cod_tramo falls back to t_ref, which ignores f_eliminar, so a
        ' deleted tramo still shows its code. soporte is 1 when the trimmed joint code starts with
        ' S in any case.
        Dim resultado As New DataTable()
        Dim conn As New Conexion(Nothing)

        Try
            ' AbrirConexion is tried only when the connection is closed. If it is still closed
            ' afterwards, the method throws, and Finally still runs its cleanup.
            If conn.IsOpen() = False Then conn.AbrirConexion(True)
            If conn.IsOpen() = False Then
                Throw New InvalidOperationException("No hay conexión con la base de datos.")
            End If
            ' Paired with ReanudarAutoCierreConexion in Finally, which runs even when the query
            ' fails.
            conn.SuspenderAutoCierreConexion()

            ' A joint is listed when it has no active characteristic row, or when tipo_union,
            ' zona_trabajo, cod_especificacion, diametro or material is NULL or <= 0. Flanged
            ' joints (those with a bridada row) also need rating, and the rest need schedule.
            ' campos_faltantes names the missing fields with the outer ';' trimmed, and
            ' n_campos_faltantes adds the same tests as 0/1. For example, a non-flanged joint with
            ' diametro 0 and schedule NULL gives "diametro;schedule" and 2. The WHERE clause
            ' repeats these tests, so they must change together.
            Dim sql As String =
                "SELECT" & vbCrLf &
                "    COALESCE(ru.cod_unidad, ub.cod_ubicacion, '') AS area," & vbCrLf &
                "    i.cod_isometrico," & vbCrLf &
                "    IFNULL(COALESCE(t.cod_tramo, t_ref.cod_tramo), '') AS cod_tramo," & vbCrLf &
                "    u.cod_union," & vbCrLf &
                "    u.id_union," & vbCrLf &
                "    CASE WHEN bg.id_union IS NOT NULL THEN 1 ELSE 0 END AS es_bridada," & vbCrLf &
                "    CASE WHEN UPPER(TRIM(IFNULL(u.cod_union, ''))) LIKE 'S%' THEN 1 ELSE 0 END AS soporte," & vbCrLf &
                "    IFNULL(tu.tipo_union, '') AS tipo_union," & vbCrLf &
                "    IFNULL(ub.cod_ubicacion, '') AS ubicacion," & vbCrLf &
                "    IFNULL(esp.cod_especificacion, '') AS especificacion," & vbCrLf &
                "    IFNULL(CAST(dia.diametro_pulgadas AS CHAR), '') AS diametro," & vbCrLf &
                "    IFNULL(mat.material, '') AS material," & vbCrLf &
                "    IFNULL(sch.schedule, '') AS schedule," & vbCrLf &
                "    IFNULL(rt.rating, '') AS rating," & vbCrLf &
                "    TRIM(BOTH ';' FROM CONCAT(" & vbCrLf &
                "        CASE WHEN gu.id_datos_caracteristicas_union IS NULL OR IFNULL(gu.tipo_union, 0) <= 0 THEN 'tipo_union;' ELSE '' END," & vbCrLf &
                "        CASE WHEN gu.id_datos_caracteristicas_union IS NULL OR IFNULL(gu.zona_trabajo, 0) <= 0 THEN 'ubicacion;' ELSE '' END," & vbCrLf &
                "        CASE WHEN gu.id_datos_caracteristicas_union IS NULL OR IFNULL(gu.cod_especificacion, 0) <= 0 THEN 'especificacion;' ELSE '' END," & vbCrLf &
                "        CASE WHEN gu.id_datos_caracteristicas_union IS NULL OR IFNULL(gu.diametro, 0) <= 0 THEN 'diametro;' ELSE '' END," & vbCrLf &
                "        CASE WHEN gu.id_datos_caracteristicas_union IS NULL OR IFNULL(gu.material, 0) <= 0 THEN 'material;' ELSE '' END," & vbCrLf &
                "        CASE" & vbCrLf &
                "          WHEN bg.id_union IS NOT NULL THEN" & vbCrLf &
                "            CASE WHEN gu.id_datos_caracteristicas_union IS NULL OR IFNULL(gu.rating, 0) <= 0 THEN 'rating;' ELSE '' END" & vbCrLf &
                "          ELSE" & vbCrLf &
                "            CASE WHEN gu.id_datos_caracteristicas_union IS NULL OR IFNULL(gu.`schedule`, 0) <= 0 THEN 'schedule;' ELSE '' END" & vbCrLf &
                "        END" & vbCrLf &
                "    )) AS campos_faltantes," & vbCrLf &
                "    (" & vbCrLf &
                "        (gu.id_datos_caracteristicas_union IS NULL OR IFNULL(gu.tipo_union, 0) <= 0) +" & vbCrLf &
                "        (gu.id_datos_caracteristicas_union IS NULL OR IFNULL(gu.zona_trabajo, 0) <= 0) +" & vbCrLf &
                "        (gu.id_datos_caracteristicas_union IS NULL OR IFNULL(gu.cod_especificacion, 0) <= 0) +" & vbCrLf &
                "        (gu.id_datos_caracteristicas_union IS NULL OR IFNULL(gu.diametro, 0) <= 0) +" & vbCrLf &
                "        (gu.id_datos_caracteristicas_union IS NULL OR IFNULL(gu.material, 0) <= 0) +" & vbCrLf &
                "        CASE" & vbCrLf &
                "          WHEN bg.id_union IS NOT NULL THEN" & vbCrLf &
                "            (gu.id_datos_caracteristicas_union IS NULL OR IFNULL(gu.rating, 0) <= 0)" & vbCrLf &
                "          ELSE" & vbCrLf &
                "            (gu.id_datos_caracteristicas_union IS NULL OR IFNULL(gu.`schedule`, 0) <= 0)" & vbCrLf &
                "        END" & vbCrLf &
                "    ) AS n_campos_faltantes" & vbCrLf &
                "FROM gstpr_wm_uniones u" & vbCrLf &
                "INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
                "        ON i.id_isometrico = u.id_isometrico" & vbCrLf &
                "       AND i.f_eliminar IS NULL" & vbCrLf &
                "       AND i.id_asunto = @id_asunto" & vbCrLf &
                "LEFT JOIN gstpr_wm_tramos t" & vbCrLf &
                "       ON t.id_tramo = u.id_tramo AND t.f_eliminar IS NULL" & vbCrLf &
                "LEFT JOIN gstpr_wm_tramos t_ref" & vbCrLf &
                "       ON t_ref.id_tramo = u.id_tramo" & vbCrLf &
                SqlConsulta7JoinGuActiva("gu") & vbCrLf &
                "LEFT JOIN gstpr_wm_datos_caracteristicas_union_bridada_generales bg" & vbCrLf &
                "       ON bg.id_union = u.id_union AND bg.f_eliminar IS NULL" & vbCrLf &
                "LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = gu.tipo_union" & vbCrLf &
                "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = gu.zona_trabajo" & vbCrLf &
                "LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = gu.cod_especificacion" & vbCrLf &
                "LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = gu.diametro" & vbCrLf &
                "LEFT JOIN gstpr_iso_material mat ON mat.id_material = gu.material" & vbCrLf &
                "LEFT JOIN gstpr_iso_schedule sch ON sch.id_schedule = gu.`schedule` AND sch.f_eliminar IS NULL" & vbCrLf &
                "LEFT JOIN gstpr_iso_rating rt ON rt.id_rating = gu.rating" & vbCrLf &
                "LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad" & vbCrLf &
                "LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL" & vbCrLf &
                "WHERE u.f_eliminar IS NULL" & vbCrLf &
                "  AND (" & vbCrLf &
                "        gu.id_datos_caracteristicas_union IS NULL" & vbCrLf &
                "     OR IFNULL(gu.tipo_union, 0) <= 0" & vbCrLf &
                "     OR IFNULL(gu.zona_trabajo, 0) <= 0" & vbCrLf &
                "     OR IFNULL(gu.cod_especificacion, 0) <= 0" & vbCrLf &
                "     OR IFNULL(gu.diametro, 0) <= 0" & vbCrLf &
                "     OR IFNULL(gu.material, 0) <= 0" & vbCrLf &
                "     OR (bg.id_union IS NOT NULL AND IFNULL(gu.rating, 0) <= 0)" & vbCrLf &
                "     OR (bg.id_union IS NULL AND IFNULL(gu.`schedule`, 0) <= 0)" & vbCrLf &
                "  )" & vbCrLf &
                "ORDER BY n_campos_faltantes DESC, i.cod_isometrico, u.cod_union;"

            ' The command runs on conn.conexion. The SqlConsulta7JoinGuActiva("gu") fragment must
            ' join under the alias gu, because every gu reference in the query depends on it.
            Using comando As New MySqlConnector.MySqlCommand(sql, conn.conexion)
                ' @id_asunto is the query's only parameter, and it limits rows to isometrics of
                ' the current subject.
                comando.Parameters.AddWithValue("@id_asunto", _asunto)
                ' Allows up to 300 seconds for the query.
                comando.CommandTimeout = 300

                Using adaptador As New MySqlConnector.MySqlDataAdapter(comando)
                    adaptador.Fill(resultado)
                End Using
            End Using
        Finally
            ' Each cleanup step has its own empty Catch. A failure while resuming therefore does
            ' not skip closing, and neither step replaces an exception already leaving the Try.
            Try
                conn.ReanudarAutoCierreConexion()
            Catch
            End Try
            Try
                If conn.IsOpen Then conn.CerrarConexion()
            Catch
            End Try
        End Try

        Return resultado
    End Function


    ''' <summary>
    ''' Wraps a table in a two-row layout: an auto-sized bold caption above a read-only grid that
    ''' fills the rest. Nothing in datos shows as an empty grid.
    ''' </summary>
    Private Function CrearPanelSoloLecturaConsulta7(datos As DataTable, etiqueta As String) As Control
        Dim panel As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim lbl As New Label() With {
            .AutoSize = True,
            .Padding = New Padding(4, 6, 12, 6),
            .Font = New Font("Tahoma", 9, FontStyle.Bold),
            .Text = etiqueta
        }

        Dim dgv As New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False
        }

        ' PrepararGridPreviewMando is applied before binding, so its settings are in place when
        ' the data arrives.
        PrepararGridPreviewMando(dgv)
        dgv.DataSource = If(datos, New DataTable())

        panel.Controls.Add(lbl, 0, 0)
        panel.Controls.Add(dgv, 0, 1)

        Return panel
    End Function

    ''' <summary>
    ''' Counts rows whose trimmed estado_end equals estado, ignoring case. It returns 0 when the
    ''' table is Nothing or lacks that column. DBNull converts to an empty string, so it matches
    ''' only an empty estado. For example, " abc " matches "ABC".
    ''' </summary>
    Private Shared Function ContarFilasEstadoEnd(datos As DataTable, estado As String) As Integer
        If datos Is Nothing OrElse Not datos.Columns.Contains("estado_end") Then
            Return 0
        End If

        Dim n As Integer = 0
        For Each row As DataRow In datos.Rows
            If String.Equals(Convert.ToString(row("estado_end"), CultureInfo.InvariantCulture).Trim(), estado, StringComparison.OrdinalIgnoreCase) Then
                n += 1
            End If
        Next
        Return n
    End Function

    ''' <summary>
    ''' Counts rows whose trimmed en_remesa is "Sí" or "Si" in any case, or exactly "1". So "SI" and
    ''' "sí" count, while "true", "01" and empty do not. It returns 0 for Nothing or for a table
    ''' without the column.
    ''' </summary>
    Private Shared Function ContarFilasEnRemesa(datos As DataTable) As Integer
        If datos Is Nothing OrElse Not datos.Columns.Contains("en_remesa") Then
            Return 0
        End If

        Dim n As Integer = 0
        For Each row As DataRow In datos.Rows
            Dim enRemesa As String = Convert.ToString(row("en_remesa"), CultureInfo.InvariantCulture).Trim()
            If String.Equals(enRemesa, "Sí", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(enRemesa, "Si", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(enRemesa, "1", StringComparison.Ordinal) Then
                n += 1
            End If
        Next
        Return n
    End Function

    ''' <summary>
    ''' Shows datos in a maximized modal window owned by this form. The caption gives the total row
    ''' count and the three counts passed in. datos must not be Nothing, because its Rows.Count is
    ''' read for the caption.
    ''' </summary>
    Private Sub MostrarVistaPreviaConsulta11(titulo As String, datos As DataTable, nRealizados As Integer, nMarcadas As Integer, nEnRemesa As Integer)
        ' Using disposes the window and its controls after ShowDialog returns.
        Using frm As New Form()
            frm.Text = titulo
            frm.StartPosition = FormStartPosition.CenterParent
            frm.WindowState = FormWindowState.Maximized

            Dim tlp As New TableLayoutPanel()
            tlp.Dock = DockStyle.Fill
            tlp.ColumnCount = 1
            tlp.RowCount = 2
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            tlp.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            Dim lbl As New Label()
            lbl.AutoSize = True
            lbl.Font = New Font("Tahoma", 9, FontStyle.Bold)
            lbl.Margin = New Padding(8, 8, 12, 6)
            lbl.Text = "Uniones END SIN producción: " & datos.Rows.Count.ToString(CultureInfo.InvariantCulture) &
                       " · con end realizados: " & nRealizados.ToString(CultureInfo.InvariantCulture) &
                       " · marcada para end: " & nMarcadas.ToString(CultureInfo.InvariantCulture) &
                       " · en remesa: " & nEnRemesa.ToString(CultureInfo.InvariantCulture) &
                       " (LorneRel no admite END sin producción)"

            Dim dgv As New DataGridView()
            dgv.Dock = DockStyle.Fill
            dgv.ReadOnly = True
            dgv.AllowUserToAddRows = False
            dgv.AllowUserToDeleteRows = False
            dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            dgv.DataSource = datos

            tlp.Controls.Add(lbl, 0, 0)
            tlp.Controls.Add(dgv, 0, 1)
            frm.Controls.Add(tlp)
            ' Blocks until the user closes the window, after which the Using block disposes it.
            frm.ShowDialog(Me)
        End Using
    End Sub


End Class
