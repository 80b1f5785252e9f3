' Opens the module windows of the main form, each one behind a permission key checked by
' ValidarPermisoFormulario, and reuses an already open window of the same name instead of showing
' a second copy. Most methods build a Funciones helper from the session values and ask it whether
' a form with the target name is open. If it is not, they pass this form's session state to a new
' instance and show it; if it is, they walk Application.OpenForms and activate the first form with
' that name. The shared state is this form's fields (_asunto, _auth_id, _id_cliente, _permisos,
' _permisos_cptcn and the tb_asunto text), and formllamador gives each child a reference back to
' this form. The PorcentajeEnd openers scan OpenForms directly, restore minimized windows, and tie
' the closing of the alcance window to a refresh of every open marcaje window.
Imports MySqlConnector
Imports System.DirectoryServices.Protocols
Imports System.Runtime.InteropServices
Imports System.Reflection.Emit
Imports System.IO.Compression
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DataGridViewAutoFilter
Imports System.Globalization
Imports OpenPop.Mime.Header
Imports OpenPop.Pop3
Imports OpenPop.Mime
Imports Microsoft.Identity.Client
Imports Microsoft.Win32
Imports System.Linq.Expressions
Imports System.Security.Policy
Imports System.Runtime.Remoting.Contexts

Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Opens the Ensayos window. The sender and e parameters are never read, so any handler with
    ''' the standard EventArgs signature can use it, and it can also be called directly.
    ''' </summary>
    Sub abrir_ensayar_union(sender As Object, e As EventArgs)

        ' When the permission check returns False the method ends without creating, showing or
        ' activating anything.
        If ValidarPermisoFormulario("acceso_form_ensayos") Then
            ' The helper gets the same three session values that are copied into the child below.
            ' CStr passes _asunto to its constructor as text.
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)

            Dim f_ensayos As New Ensayos
            Dim nombre_form As String = "Ensayos"
            ' The Ensayos instance above is created before this check. When a window named
            ' "Ensayos" is already open, that new instance is never shown and only the existing
            ' window is activated.
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then
                ' CInt throws an InvalidCastException when _asunto holds text that is not a
                ' number, so _asunto must hold a whole number before this runs; for example "12"
                ' becomes 12.
                f_ensayos.asunto_ = CInt(Me._asunto)
                f_ensayos.texto_asunto = Me.tb_asunto.Text
                f_ensayos._auth_id = Me._auth_id
                f_ensayos.id_cliente_ = CInt(Me._id_cliente)
                f_ensayos._permisos = Me._permisos
                f_ensayos._permisos_cptcn = Me._permisos_cptcn
                ' formllamador gives the child a reference to this main form for as long as the
                ' child is open.
                f_ensayos.formllamador = Me
                ' Setting Name to the lookup key lets the Name comparison in the Else branch find
                ' this instance on a later call.
                f_ensayos.Name = nombre_form
                f_ensayos.Show()
            Else
                ' Only the first open form whose Name equals the key is activated. If none
                ' matches, the loop ends and the call has no visible effect.
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' One handler serves several buttons: the Tag of the clicked button decides which of two
    ''' economic windows opens. The parameters are typed as Button and MouseEventArgs, so it fits
    ''' mouse events of a Button.
    ''' </summary>
    Sub Abrir_form_control_economico(sender As System.Windows.Forms.Button, e As System.Windows.Forms.MouseEventArgs)
        Dim btn_sender As System.Windows.Forms.Button = sender
        ' The helper is built before the Tag is read and before any permission check, and both
        ' cases below share it.
        Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)

        ' CInt converts the Tag. A Tag of 1 or "1" selects Control_Economico and 2 or "2" selects
        ' Certificacion_contrato. An unset Tag converts to 0 and, like any other whole number,
        ' matches no case, so the click does nothing. Non-numeric text makes CInt throw.
        Select Case CInt(btn_sender.Tag)
            Case 1
                ' Each case checks its own permission key, so a user may be allowed to open one
                ' window of the pair and not the other.
                If ValidarPermisoFormulario("acceso_form_control_economico") Then
                    Dim f_control_economico As New Control_Economico

                    Dim nombre_form As String = "Control_Economico"
                    ' The Else branch matches on Name, so it finds the open window only when that
                    ' form's Name equals "Control_Economico".
                    If metodos_generales.existe_formulario_abierto(nombre_form) = False Then
                        f_control_economico._asunto = CInt(Me._asunto)
                        f_control_economico.texto_asunto = Me.tb_asunto.Text

                        f_control_economico._auth_id = Me._auth_id
                        f_control_economico._id_cliente = Me._id_cliente
                        f_control_economico._permisos = Me._permisos
                        f_control_economico._permisos_cptcn = Me._permisos_cptcn
                        f_control_economico.formllamador = Me
                        f_control_economico.Show()
                    Else
                        For Each frm As System.Windows.Forms.Form In Application.OpenForms
                            If frm.Name = nombre_form Then
                                frm.Activate()
                                Exit For
                            End If
                        Next
                    End If
                End If
            ' Same create-or-activate flow as case 1, for the Certificacion_contrato window under
            ' its own permission key.
            Case 2
                If ValidarPermisoFormulario("acceso_form_certificacion_contrato") Then
                    Dim f_Certificacion_contrato As New Certificacion_contrato

                    Dim nombre_form As String = "Certificacion_contrato"
                    If metodos_generales.existe_formulario_abierto(nombre_form) = False Then
                        f_Certificacion_contrato._asunto = CInt(Me._asunto)
                        f_Certificacion_contrato.texto_asunto = Me.tb_asunto.Text

                        f_Certificacion_contrato._auth_id = Me._auth_id
                        f_Certificacion_contrato._id_cliente = Me._id_cliente
                        f_Certificacion_contrato._permisos = Me._permisos
                        f_Certificacion_contrato._permisos_cptcn = Me._permisos_cptcn
                        f_Certificacion_contrato.formllamador = Me
                        f_Certificacion_contrato.Show()
                    Else
                        For Each frm As System.Windows.Forms.Form In Application.OpenForms
                            If frm.Name = nombre_form Then
                                frm.Activate()
                                Exit For
                            End If
                        Next
                    End If
                End If
        End Select

    End Sub
    ''' <summary>
    ''' Opens the ResumenCE window under the key acceso_form_resumence. The child receives both the
    ''' numeric _asunto and the text currently in tb_asunto.
    ''' </summary>
    Sub Abrir_form_resumen_ce()

        If ValidarPermisoFormulario("acceso_form_resumence") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f_resumenCE As New ResumenCE

            Dim nombre_form As String = "ResumenCE"
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then
                f_resumenCE._asunto = CInt(Me._asunto)
                f_resumenCE.texto_asunto = Me.tb_asunto.Text

                f_resumenCE._auth_id = Me._auth_id
                f_resumenCE._id_cliente = Me._id_cliente
                f_resumenCE._permisos = Me._permisos
                f_resumenCE._permisos_cptcn = Me._permisos_cptcn

                f_resumenCE.formllamador = Me
                f_resumenCE.Show()
            Else
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' The local variable is named f_resumenCE, but the instance created is a ResumenTnp, and
    ''' "ResumenTnp" is both the lookup key and the name of the form activated.
    ''' </summary>
    Sub Abrir_form_resumen_tnp()
        If ValidarPermisoFormulario("acceso_form_resumentnp") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f_resumenCE As New ResumenTnp

            Dim nombre_form As String = "ResumenTnp"
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then
                f_resumenCE._asunto = CInt(Me._asunto)
                f_resumenCE.texto_asunto = Me.tb_asunto.Text

                f_resumenCE._auth_id = Me._auth_id
                f_resumenCE._id_cliente = Me._id_cliente
                f_resumenCE._permisos = Me._permisos
                f_resumenCE._permisos_cptcn = Me._permisos_cptcn
                f_resumenCE.formllamador = Me
                f_resumenCE.Show()
            Else
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same flow for ResumenOt under the key acceso_form_resumenot. The variable name f_resumenCE
    ''' does not reflect the type created.
    ''' </summary>
    Sub Abrir_form_resumen_ot()
        If ValidarPermisoFormulario("acceso_form_resumenot") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f_resumenCE As New ResumenOt

            Dim nombre_form As String = "ResumenOt"
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then
                f_resumenCE._asunto = CInt(Me._asunto)
                f_resumenCE.texto_asunto = Me.tb_asunto.Text

                f_resumenCE._auth_id = Me._auth_id
                f_resumenCE._id_cliente = Me._id_cliente
                f_resumenCE._permisos = Me._permisos
                f_resumenCE._permisos_cptcn = Me._permisos_cptcn

                f_resumenCE.formllamador = Me
                f_resumenCE.Show()
            Else
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Declared Public, unlike most openers in this class, so code outside Form_DodoMilenium that
    ''' holds a reference to it can open Casar_horas_ot.
    ''' </summary>
    Public Sub Abrir_form_casar_horas_ot()
        If ValidarPermisoFormulario("acceso_form_casar_horas_ot") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f_casar_horas_ot As New Casar_horas_ot

            Dim nombre_form As String = "Casar_horas_ot"
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then

                f_casar_horas_ot._asunto = CInt(Me._asunto)
                f_casar_horas_ot.texto_asunto = Me.tb_asunto.Text

                f_casar_horas_ot._auth_id = Me._auth_id
                f_casar_horas_ot._id_cliente = Me._id_cliente
                f_casar_horas_ot._permisos = Me._permisos
                f_casar_horas_ot._permisos_cptcn = Me._permisos_cptcn

                f_casar_horas_ot.formllamador = Me
                f_casar_horas_ot.Show()
            Else
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens Formato_tnp under the key acceso_form_formato_tnp, copying the tb_asunto text as well
    ''' as the numeric subject.
    ''' </summary>
    Sub Abrir_form_tnp()
        If ValidarPermisoFormulario("acceso_form_formato_tnp") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f_tnp As New Formato_tnp

            Dim nombre_form As String = "Formato_tnp"
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then

                f_tnp._asunto = CInt(Me._asunto)
                f_tnp.texto_asunto = Me.tb_asunto.Text

                f_tnp._auth_id = Me._auth_id
                f_tnp._id_cliente = Me._id_cliente
                f_tnp._permisos = Me._permisos
                f_tnp._permisos_cptcn = Me._permisos_cptcn

                f_tnp.formllamador = Me
                f_tnp.Show()
            Else
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens Revisar_parte_cliente under its own permission key. The Else branch relies on the open
    ''' window's Name equalling "Revisar_parte_cliente".
    ''' </summary>
    Sub Abrir_revisar_parte_cliente()

        If ValidarPermisoFormulario("acceso_form_revisar_parte_cliente") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f_rpc As New Revisar_parte_cliente

            Dim nombre_form As String = "Revisar_parte_cliente"
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then

                f_rpc._asunto = CInt(Me._asunto)
                f_rpc.texto_asunto = Me.tb_asunto.Text

                f_rpc._auth_id = Me._auth_id
                f_rpc._id_cliente = Me._id_cliente
                f_rpc._permisos = Me._permisos
                f_rpc._permisos_cptcn = Me._permisos_cptcn

                f_rpc.formllamador = Me
                f_rpc.Show()
            Else
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens Resumen_Produccion with the same set of session values as the other summary windows,
    ''' including the tb_asunto text.
    ''' </summary>
    Sub Abrir_form_resumen_produccion()
        If ValidarPermisoFormulario("acceso_form_resumen_produccion") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f_rp As New Resumen_Produccion

            Dim nombre_form As String = "Resumen_Produccion"
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then

                f_rp._asunto = CInt(Me._asunto)
                f_rp.texto_asunto = Me.tb_asunto.Text

                f_rp._auth_id = Me._auth_id
                f_rp._id_cliente = Me._id_cliente
                f_rp._permisos = Me._permisos
                f_rp._permisos_cptcn = Me._permisos_cptcn

                f_rp.formllamador = Me
                f_rp.Show()
            Else
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens Panel_descargas under the key acceso_form_panel_descargas.
    ''' </summary>
    Sub Abrir_form_panel_descargas()

        If ValidarPermisoFormulario("acceso_form_panel_descargas") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f_Panel_descargas As New Panel_descargas

            Dim nombre_form As String = "Panel_descargas"
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then

                ' Unlike the summary windows, this child receives no texto_asunto, only the
                ' numeric subject and the session values below.
                f_Panel_descargas._asunto = CInt(Me._asunto)

                f_Panel_descargas._auth_id = Me._auth_id
                f_Panel_descargas._id_cliente = Me._id_cliente
                f_Panel_descargas._permisos = Me._permisos
                f_Panel_descargas._permisos_cptcn = Me._permisos_cptcn

                f_Panel_descargas.formllamador = Me
                f_Panel_descargas.Show()
            Else
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Public opener for the Control_Materiales_Panel window. The lookup key matches the class
    ''' name, not the method name.
    ''' </summary>
    Public Sub Abrir_form_control_materiales()

        If ValidarPermisoFormulario("acceso_form_control_materiales") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f_cm As New Control_Materiales_Panel

            Dim nombre_form As String = "Control_Materiales_Panel"
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then

                f_cm._asunto = CInt(Me._asunto)

                f_cm._auth_id = Me._auth_id
                f_cm._id_cliente = Me._id_cliente
                f_cm._permisos = Me._permisos
                f_cm._permisos_cptcn = Me._permisos_cptcn

                f_cm.formllamador = Me
                f_cm.Show()
            Else
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens Mediciones. As with Panel_descargas, no tb_asunto text is passed.
    ''' </summary>
    Sub Abrir_form_mediciones()
        If ValidarPermisoFormulario("acceso_form_mediciones") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f_med As New Mediciones

            Dim nombre_form As String = "Mediciones"
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then

                f_med._asunto = CInt(Me._asunto)

                f_med._auth_id = Me._auth_id
                f_med._id_cliente = Me._id_cliente
                f_med._permisos = Me._permisos
                f_med._permisos_cptcn = Me._permisos_cptcn

                f_med.formllamador = Me
                f_med.Show()
            Else
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' The permission key is acceso_form_configurador_dia_sch_mat, which is spelled differently
    ''' from the method name; changing the key here changes who can open the window.
    ''' </summary>
    Public Sub Abrir_form_configurar_dia_sch_mat()
        If ValidarPermisoFormulario("acceso_form_configurador_dia_sch_mat") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f_config_smatex As New Configurador_dia_sch_mat

            Dim nombre_form As String = "Configurador_dia_sch_mat"
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then

                f_config_smatex._asunto = CInt(Me._asunto)

                f_config_smatex._auth_id = Me._auth_id
                f_config_smatex._id_cliente = Me._id_cliente
                f_config_smatex._permisos = Me._permisos
                f_config_smatex._permisos_cptcn = Me._permisos_cptcn

                f_config_smatex.formllamador = Me
                f_config_smatex.Show()
            Else
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses early returns instead of an If/Else. When the helper reports the window open, the first
    ''' form with the matching Name is activated and the method returns. If the helper reports it
    ''' open but no Name matches, the loop finishes and a new instance is created below.
    ''' </summary>
    Sub Abrir_form_pe_end_marcaje()

        If ValidarPermisoFormulario("acceso_form_porcentajeend_marcaje") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)


            Dim nombre_form As String = "PorcentajeEnd_Marcaje"
            If metodos_generales.existe_formulario_abierto(nombre_form) Then
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Return
                    End If
                Next
            End If

            ' Here the instance is created only after the existence check. Name is set to the key
            ' so that both this loop and later calls can find it.
            Dim f_pe As New PorcentajeEnd_Marcaje
            f_pe.Name = nombre_form
            f_pe._asunto = CInt(Me._asunto)
            f_pe._auth_id = Me._auth_id
            ' _id_cliente goes through CInt for this child, so it must hold whole-number text;
            ' several other openers copy it unchanged.
            f_pe._id_cliente = CInt(Me._id_cliente)
            f_pe._permisos = Me._permisos
            f_pe._permisos_cptcn = Me._permisos_cptcn
            f_pe.formllamador = Me
            f_pe.Show()

        End If
    End Sub

    ''' <summary>
    ''' Finds an open window by scanning OpenForms directly instead of asking Funciones, and skips
    ''' forms that are already disposed.
    ''' </summary>
    Sub Abrir_form_pe_end_alcance()

        If ValidarPermisoFormulario("acceso_form_porcentajeend_alcance") Then
            For Each frm As System.Windows.Forms.Form In Application.OpenForms
                If frm.Name = "PorcentajeEnd_Alcance" AndAlso Not frm.IsDisposed Then
                    ' A minimized window is restored before Activate and BringToFront so that it
                    ' becomes visible on screen and does not only take focus.
                    If frm.WindowState = FormWindowState.Minimized Then frm.WindowState = FormWindowState.Normal
                    frm.Activate()
                    frm.BringToFront()
                    Exit Sub
                End If
            Next
            Dim f_pe As New PorcentajeEnd_Alcance
            f_pe.Name = "PorcentajeEnd_Alcance"
            f_pe._asunto = CInt(Me._asunto)
            f_pe._auth_id = Me._auth_id
            f_pe._id_cliente = CInt(Me._id_cliente)
            f_pe._permisos = Me._permisos
            f_pe.formllamador = Me
            ' These three settings give the child its own taskbar entry and minimize and maximize
            ' buttons.
            f_pe.ShowInTaskbar = True
            f_pe.MinimizeBox = True
            f_pe.MaximizeBox = True
            ' The closing handler is attached only to newly created instances. A reused window
            ' keeps the handler attached when it was created, so closing any alcance window opened
            ' here refreshes the marcaje windows.
            AddHandler f_pe.FormClosed, AddressOf OnFormAlcanceClosedRefrescarMarcaje
            f_pe.Show()
        End If
    End Sub
    ''' <summary>Al cerrar PorcentajeEnd_Alcance, avisar a las ventanas Marcaje para que actualicen los combos (nuevo alcance en BD).</summary>
    Private Sub OnFormAlcanceClosedRefrescarMarcaje(sender As Object, e As FormClosedEventArgs)
        ' The sender and event arguments are not used. Every open, undisposed
        ' PorcentajeEnd_Marcaje is refreshed, whether there are several or none.
        For Each frm As System.Windows.Forms.Form In Application.OpenForms
            ' TryCast returns Nothing for forms of any other type, so those are skipped without an
            ' exception.
            Dim marcaje As PorcentajeEnd_Marcaje = TryCast(frm, PorcentajeEnd_Marcaje)
            If marcaje IsNot Nothing AndAlso Not marcaje.IsDisposed Then
                marcaje.RefrescarComboAlcanceMarcaje(0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Abre o trae al frente el formulario de configuración de uniones (PorcentajeEnd_ConfigUniones).
    ''' Si no hay uno abierto, crea uno nuevo y lo muestra.
    ''' </summary>
    ''' <param name="abrirConIncompletos">True cuando se navega desde Uniones incompletas.</param>
    Sub Abrir_form_pe_end_config_uniones(Optional abrirConIncompletos As Boolean = False)
        ' Uses the same direct scan as the alcance opener. The optional flag matters only on the
        ' path that comes from the incomplete-unions entry point.
        If ValidarPermisoFormulario("acceso_form_porcentajeend_config_uniones") Then
            For Each frm As System.Windows.Forms.Form In Application.OpenForms
                If frm.Name = "PorcentajeEnd_ConfigUniones" AndAlso Not frm.IsDisposed Then
                    ' Si ya está abierto y se llamó desde incompletas, actualizar filtro y refrescar.
                    Dim formExistente = TryCast(frm, PorcentajeEnd_ConfigUniones)
                    ' With the flag False, an open window is brought forward with its current
                    ' filter. With True, the filter is reapplied and the query rerun before
                    ' activation.
                    If formExistente IsNot Nothing AndAlso abrirConIncompletos Then
                        formExistente.AplicarFiltroIncompletosYConsultar()
                    End If
                    If frm.WindowState = FormWindowState.Minimized Then frm.WindowState = FormWindowState.Normal
                    frm.Activate()
                    frm.BringToFront()
                    Exit Sub
                End If
            Next
            ' A new window is created only when the scan found no undisposed form with this Name.
            Dim f_pe As New PorcentajeEnd_ConfigUniones
            f_pe.Name = "PorcentajeEnd_ConfigUniones"
            f_pe._asunto = CInt(Me._asunto)
            f_pe._auth_id = Me._auth_id
            f_pe._id_cliente = CInt(Me._id_cliente)
            f_pe._permisos = Me._permisos
            f_pe.formllamador = Me
            ' For a new window the flag is passed as FiltroIncompletosInicial before Show, instead
            ' of through a call to AplicarFiltroIncompletosYConsultar.
            f_pe.FiltroIncompletosInicial = abrirConIncompletos
            f_pe.ShowInTaskbar = True
            f_pe.MinimizeBox = True
            f_pe.MaximizeBox = True
            f_pe.Show()
        End If
    End Sub

    ''' <summary>
    ''' Opens Check_list_bridas under the key acceso_form_check_list_bridas.
    ''' </summary>
    Public Sub Abrir_form_check_list_bridadas()
        If ValidarPermisoFormulario("acceso_form_check_list_bridas") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f_check_list_bridas As New Check_list_bridas

            Dim nombre_form As String = "Check_list_bridas"
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then

                f_check_list_bridas._asunto = CInt(Me._asunto)

                f_check_list_bridas._auth_id = Me._auth_id
                f_check_list_bridas._id_cliente = Me._id_cliente
                f_check_list_bridas._permisos = Me._permisos
                f_check_list_bridas._permisos_cptcn = Me._permisos_cptcn

                f_check_list_bridas.formllamador = Me
                ' Name is set after the session values but before Show, which is enough for the
                ' Else branch of a later call to match it.
                f_check_list_bridas.Name = nombre_form
                f_check_list_bridas.Show()
            Else
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The config-uniones window takes precedence. A user with
    ''' acceso_form_porcentajeend_config_uniones gets that window opened with the incomplete filter.
    ''' The Uniones_incompletas window opens only for users who lack that key but hold
    ''' acceso_form_uniones_incompletas.
    ''' </summary>
    Public Sub Abrir_form_uniones_incompletas()
        If ValidarPermisoFormulario("acceso_form_porcentajeend_config_uniones") Then
            Me.Abrir_form_pe_end_config_uniones(True)
            Return
        End If
        ' On this path ValidarPermisoFormulario is called twice, once for each key.
        If Not ValidarPermisoFormulario("acceso_form_uniones_incompletas") Then Return

        Dim nombreForm As String = "Uniones_incompletas"
        ' An open, undisposed window with this name is reused. Unlike the PorcentajeEnd openers, a
        ' minimized one is not restored first.
        For Each frm As System.Windows.Forms.Form In Application.OpenForms
            If frm.Name = nombreForm AndAlso Not frm.IsDisposed Then
                frm.Activate()
                frm.BringToFront()
                Return
            End If
        Next

        Dim idCliente As Integer = 0
        ' _id_cliente is read as text: Nothing becomes an empty string, surrounding spaces are
        ' trimmed and the invariant culture is used. For example " 42 " gives 42, while
        ' non-numeric text leaves idCliente at 0 instead of throwing as CInt would.
        Integer.TryParse(If(Me._id_cliente, "").Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idCliente)

        ' The object initializer sets Name before Show so the scan above finds this instance next
        ' time. id_asunto_ receives _asunto without conversion.
        Dim f_uni_inc = New Uniones_incompletas With {
            .Name = nombreForm,
            .id_asunto_ = Me._asunto,
            ._auth_id = Me._auth_id,
            ._permisos = Me._permisos,
            .id_cliente_ = idCliente
        }
        f_uni_inc.Show()
    End Sub

    ''' <summary>
    ''' Opens Certificacion_origen_2 under the key acceso_form_certificacion_origen_2.
    ''' </summary>
    Public Sub Abrir_form_certificaciones_a_origen()
        If ValidarPermisoFormulario("acceso_form_certificacion_origen_2") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f As New Certificacion_origen_2

            Dim nombre_form As String = "Certificacion_origen_2"
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then

                ' The subject is passed through unconverted as id_asunto_, while the client id
                ' goes through CInt, so a non-numeric _id_cliente throws here.
                f.id_asunto_ = Me._asunto
                f._auth_id = Me._auth_id
                f.id_cliente_ = CInt(Me._id_cliente)
                f._permisos = Me._permisos
                f._permisos_cptcn = Me._permisos_cptcn
                f.formllamador = Me
                f.Show()
            Else
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If

        End If


    End Sub

    ''' <summary>
    ''' Opens Ultimo_dia. The variable is named f_control_economico, but the type created and the
    ''' lookup key are both Ultimo_dia.
    ''' </summary>
    Sub Abrir_form_ultimo_dia()
        If ValidarPermisoFormulario("acceso_form_ultimo_dia") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f_control_economico As New Ultimo_dia

            Dim nombre_form As String = "Ultimo_dia"
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then
                f_control_economico._asunto = CInt(Me._asunto)
                f_control_economico._auth_id = Me._auth_id
                f_control_economico._id_cliente = Me._id_cliente
                f_control_economico._permisos = Me._permisos
                f_control_economico._permisos_cptcn = Me._permisos_cptcn
                f_control_economico.formllamador = Me
                f_control_economico.Show()
            Else
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens Cronograma with the same session values and no tb_asunto text.
    ''' </summary>
    Sub Abrir_form_cronograma()
        If ValidarPermisoFormulario("acceso_form_cronograma") Then
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f_cronograma As New Cronograma

            Dim nombre_form As String = "Cronograma"
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then
                f_cronograma._asunto = CInt(Me._asunto)
                f_cronograma._auth_id = Me._auth_id
                f_cronograma._id_cliente = Me._id_cliente
                f_cronograma._permisos = Me._permisos
                f_cronograma._permisos_cptcn = Me._permisos_cptcn
                f_cronograma.formllamador = Me
                f_cronograma.Show()
            Else
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
End Class
