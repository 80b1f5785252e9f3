' Locates the external robot executable, installs it when possible, starts it, and turns its early
' outcome into a message for the user. LanzarAutorizados drives the flow in order:
' AsegurarRobotDisponible and the updater make sure an exe exists, the flags become a command
' line, PreflightCredencialesSiAplica can stop the launch, ConstruirStartInfo builds the process,
' and EsperarSalidaOSenalTerminal waits about ten seconds to tell a long-running robot from one
' that quit at once. Every lookup goes through ListarCandidatosExe, whose order is the search
' priority, so installing, warning and launching agree on which file counts. The only mutable
' state is the flag that limits the missing-exe warning to once per session.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

Public Module LorneRel_RobotLauncher

    ''' <summary>
    ''' DirBinRobot sits under DirBaseRobot. Auto-copies go into DirBinRobot, while the log and
    ''' screenshot folders named in result messages are built from DirBaseRobot.
    ''' </summary>
    Public Const DirBaseRobot As String = "C:\Solvirel_dodom\lornerel_robot"
    Public Const DirBinRobot As String = "C:\Solvirel_dodom\lornerel_robot\bin"
    Public Const NombreExeRobot As String = "LorneRelRobot.exe"
    Public Const SlugPermisoEncolar As String = "acceso_form_lornerel_encolar_informes"
    Public Const UrlInstalacionApps As String = "https://apps.empresa.example/LorneRelRobot/"
    Public Const ScriptInstalacionPc As String = "scripts\install_lornerel_robot_on_pc.ps1"

    ''' <summary>
    ''' Module-wide flag that starts False. AvisarRobotFaltanteConOpcionInstalar sets it before its
    ''' dialog appears, so later unforced calls return silently even if showing the dialog failed.
    ''' </summary>
    Private _avisoExeFaltanteMostrado As Boolean

    ''' <summary>
    ''' Lanza LorneRelRobot (Chromium + cola AUTORIZADO). Si no hay exe, instala/actualiza y avisa con el resultado.
    ''' </summary>
    ''' <param name="maxItems">Tope opcional (partes en progreso en esta ejecución).</param>
    ''' <param name="cicloUsuario">Si >0, pasa --ciclo-usuario N y filtra la cola por (AUTORIZADO, N).</param>
    Public Function LanzarAutorizados(
            Optional maxItems As Integer = 20,
            Optional autoAuthYSubir As Boolean = False,
            Optional cicloUsuario As Integer = 0,
            Optional authPreferencias As Integer = 0,
            Optional ownerUi As IWin32Window = Nothing,
            Optional sobrescribir As Boolean = False,
            Optional idAsunto As Integer = 0,
            Optional soloNde100 As Boolean = False,
            Optional soloProgressWeld As Boolean = False,
            Optional canalUnion As Boolean = False) As String

        ' Collects the updater's message or error text. It is appended as an Update line to launch
        ' results, or to the not-installed message.
        Dim msg As String = ""
        Dim owner As IWin32Window = LorneRel_UiDialogos.ResolverOwner(ownerUi)

        ' If the exe is missing, the updater first gets a chance to install it, and availability
        ' is checked again. On success control jumps straight to the launch, so the updater does
        ' not run a second time.
        If Not AsegurarRobotDisponible(False) Then
            Try
                Dim r = LorneRel_RobotUpdater.ComprobarYAplicarSiHaceFalta(False, owner)
                If r IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(r.Mensaje) Then msg = r.Mensaje
            Catch ex As Exception
                msg = "Instalación/update no comprobado: " & ex.Message
            End Try

            ' GoTo LanzarProceso skips the update block below, because that check already ran in
            ' this branch.
            If AsegurarRobotDisponible(False) Then GoTo LanzarProceso

            ' Forced, so the dialog appears even if this session already showed it, because the
            ' user explicitly asked to launch.
            AvisarRobotFaltanteConOpcionInstalar(owner, True)
            Return "No se lanzó el robot: LorneRelRobot.exe no está instalado en este PC." & vbCrLf & vbCrLf &
                  "Sin el exe no hay proceso ni MFA en el móvil." & vbCrLf &
                  "Instale desde: " & UrlInstalacionApps & vbCrLf &
                  "Destino: " & Path.Combine(DirBinRobot, NombreExeRobot) &
                  If(String.IsNullOrWhiteSpace(msg), "", vbCrLf & vbCrLf & msg)
        End If

        ' The exe already exists, but the updater may still replace it before the start. An
        ' updater exception only changes msg; the launch continues.
        Try
            Dim r = LorneRel_RobotUpdater.ComprobarYAplicarSiHaceFalta(False, owner)
            If r IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(r.Mensaje) Then
                msg = r.Mensaje
                Dim aplicado As Boolean = r.Actualizado
            End If
        Catch ex As Exception
            msg = "Update no comprobado: " & ex.Message
        End Try

LanzarProceso:
        ' The database port of the current environment is passed to the robot as the
        ' LORNEREL_DB_PORT environment variable, not as an argument.
        Dim puerto As Integer = LorneRel_Credenciales.PuertoMysqlEntornoActual
        Dim args As New List(Of String)
        ' The three modes are exclusive. For example, soloNde100 and canalUnion both True give
        ' combos = 2, and the method returns an error without launching. This test runs after the
        ' update step, so an update may already have been applied.
        Dim combos As Integer = If(soloNde100, 1, 0) + If(soloProgressWeld, 1, 0) + If(canalUnion, 1, 0)
        If combos > 1 Then
            Return "No se pueden combinar --solo-nde100, --canal weld y --canal union."
        End If
        ' In NDE100 mode maxItems, autoAuthYSubir, sobrescribir and idAsunto are not passed at
        ' all.
        If soloNde100 Then
            args.Add("--solo-nde100")
            ' Con AUTORIZADO en cola, --solo-nde100 es modalidad prioritaria: mantener Chromium y no subir
            ' aunque el acceso web siga caducado. El robot trata el boton NDE100 como opcional si no aparece.
            args.Add("--forzar-nde100")
            ' Sin --max: la rutina NDE100 genera welds sin tope artificial en esta barrida.
        ElseIf soloProgressWeld OrElse canalUnion Then
            ' Channel mode sends --canal union or --canal weld, plus the cap and the subject
            ' filter. autoAuthYSubir and sobrescribir are not passed in this mode.
            args.Add("--canal")
            args.Add(If(canalUnion, "union", "weld"))
            If maxItems > 0 Then
                args.Add("--max")
                args.Add(maxItems.ToString(CultureInfo.InvariantCulture))
            End If
            If idAsunto > 0 Then
                args.Add("--asunto")
                args.Add(idAsunto.ToString(CultureInfo.InvariantCulture))
            End If
        Else
            ' Default queue mode. For example, maxItems 20 and idAsunto 5 with both switches off
            ' give --max 20 --asunto 5. A maxItems of 0 or less sends no cap.
            If maxItems > 0 Then
                args.Add("--max")
                args.Add(maxItems.ToString(CultureInfo.InvariantCulture))
            End If
            If autoAuthYSubir Then
                args.Add("--auto-auth-y-subir")
            End If
            If sobrescribir Then
                args.Add("--sobrescribir")
            End If
            ' --asunto N: subproceso JalnoVio; el robot procesa cola solo para ese Id_Asunto.
            If idAsunto > 0 Then
                args.Add("--asunto")
                args.Add(idAsunto.ToString(CultureInfo.InvariantCulture))
            End If
        End If

        ' Added in every mode, after the mode-specific arguments.
        If cicloUsuario > 0 Then
            args.Add("--ciclo-usuario")
            args.Add(cicloUsuario.ToString(CultureInfo.InvariantCulture))
        End If

        ' Preflight: mismo Id_User que verá el robot (asunto.AuthNDT vía ciclo) si no hay credenciales →
        ' no lanzar exe en modo silencioso ni NDE100 con búsqueda en Forms.
        Dim authPre As Integer = If(authPreferencias > 0, authPreferencias, cicloUsuario)
        ' authPre is authPreferencias when positive, otherwise cicloUsuario. For example, 0 and 42
        ' check employee 42. When both are 0 the preflight is skipped and visible mode stays off.
        Dim idVal = PreflightCredencialesSiAplica(authPre)
        ' Any non-empty text is an abort reason and becomes the method's result.
        If Not String.IsNullOrEmpty(idVal) Then Return idVal

        ' Visible mode needs a known employee with the preference set. The same choice is also
        ' passed to the robot as the LORNEREL_UI_VISIBLE environment variable.
        Dim uiVisible = (authPre > 0 AndAlso LorneRel_Preferencias.MostrarProcesoSubida(authPre))
        If uiVisible Then args.Add("--visible")

        ' Nothing means neither the exe nor the project file for dotnet run was found at this
        ' point. The user is then warned again, with the dialog forced.
        Dim psi = ConstruirStartInfo(args, puerto, uiVisible)
        If psi Is Nothing Then
            AvisarRobotFaltanteConOpcionInstalar(Nothing, True)
            Return "No se lanzó el robot: " & MensajeExeNoEncontrado(True)
        End If

        Try
            ' Disposing the Process object only releases the handle. The robot keeps running after
            ' this method returns.
            Using p As Process = Process.Start(psi)
            If p Is Nothing Then Return "Process.Start devolvió Nothing."

            Dim pidRobot As Integer = p.Id
            ' The first matching condition picks the suffix: NDE100, then Weld channel, then union
            ' channel, then visible UI, otherwise the default text.
            Dim sufijoModo = If(soloNde100, " · modo END100 / NDE100 (sin cola)",
                             If(soloProgressWeld, " · canal Progress Weld / Visual (cola_weld)",
                             If(canalUnion, " · canal creación de uniones (cola_union)",
                             If(uiVisible, " · UI visible (demo)", " · Chromium visible (MFA + lote; no headless tras login)"))))
            ' The header holds the PID, the database label, the mode and the exact command line,
            ' so the call can be repeated by hand.
            Dim cabeceraLanzada As String = "Robot lanzado (PID " & pidRobot.ToString(CultureInfo.InvariantCulture) _
                & ") · BD " & LorneRel_Credenciales.EtiquetaEntornoPuerto() & sufijoModo & vbCrLf _
                & psi.FileName & " " & psi.Arguments

            ' Dar al exe hasta 10 s para resolver la cola y abrir Chromium antes de validar quick-exit.
            ' Si sigue vivo, el lanzamiento es correcto (cola → Chromium → login/MFA si hace falta).
            If Not EsperarSalidaOSenalTerminal(p, pidRobot, 10000) Then
                ' Reaching here means the wait timed out with the process still alive, which
                ' counts as a successful launch. Each mode gets its own next-step text.
                Dim extraOkClave As String = If(String.IsNullOrWhiteSpace(msg), "", vbCrLf & "Update: " & msg)
                If soloNde100 Then
                    Return cabeceraLanzada & vbCrLf & vbCrLf _
                         & "El proceso sigue activo (>10 s)." & vbCrLf _
                         & "Modo END100: abre Chromium → login/MFA si hace falta → Preparation → NDE100 (Search sin filtros; activa welds elegibles)." & vbCrLf _
                         & "No toca la cola de subida. Logs: " & Path.Combine(DirBaseRobot, "logs") & extraOkClave
                ElseIf soloProgressWeld Then
                    Return cabeceraLanzada & vbCrLf & vbCrLf _
                         & "El proceso sigue activo (>10 s)." & vbCrLf _
                         & "Canal Weld: cola AUTORIZADO → Chromium → Progress Weld → Rep/Fecha/Acc → Save → SUBIDO." & vbCrLf _
                         & "Logs: " & Path.Combine(DirBaseRobot, "logs") & extraOkClave
                Else
                    Return cabeceraLanzada & vbCrLf & vbCrLf _
                         & "El proceso sigue activo (>10 s)." & vbCrLf _
                         & "Siguiente paso: el robot lee la cola AUTORIZADO; solo entonces abre Chromium." & vbCrLf _
                         & "· Si hay filas AUTORIZADO y la sesión LorneRel está caducada → ventana Chromium + MFA en el móvil / icono bandeja." & vbCrLf _
                         & "· Si la sesión sigue viva → mismo Chromium procesa el lote (sin cerrar/reabrir a headless)." & vbCrLf _
                         & "· «UI visible (demo)» solo mantiene Chromium a la vista; no inventa cola ni salta MFA." & vbCrLf _
                         & "Compruebe: Administrador de tareas → LorneRelRobot (PID " & pidRobot.ToString(CultureInfo.InvariantCulture) & "); logs en " & Path.Combine(DirBaseRobot, "logs") & extraOkClave
                End If
            End If

            ' From here the robot has exited, or its state could not be queried. ExitCode stays -1
            ' if reading it throws.
            Dim exitCode As Integer = -1
            Try : exitCode = p.ExitCode : Catch : End Try
            ' The start-up snapshot the robot writes explains quick exits that the exit code alone
            ' cannot. FormatearParaUi combines the snapshot with the code.
            Dim snap = LorneRel_ArranqueEstado.Leer()
            Dim resumenArranque As String = LorneRel_ArranqueEstado.FormatearParaUi(snap, exitCode)
            Dim extraOk As String = If(String.IsNullOrWhiteSpace(msg), "", vbCrLf & "Update: " & msg)

            ' Exit code 10 is the robot's self-update restart. It is reported before any failure
            ' cause is chosen.
            If exitCode = 10 Then
                Return cabeceraLanzada & vbCrLf & vbCrLf _
                     & "El robot se está auto-actualizando y se relanzará solo." & vbCrLf & resumenArranque & extraOk
            End If

            ' El robot corto decide: ya no enumeramos causas falsas en la UI (ni token caducado, ni sesion caducada
            ' si no hay trabajo que hacer). Solo reportamos lo que el exe realmente decidio.
            Dim causa As String
            ' The order of the checks matters. A missing browser (exit 2 or a falta_chromium
            ' snapshot) wins over every mode-specific result, so an NDE100 run with that snapshot
            ' is not reported as OK even with exit 0.
            If exitCode = 2 OrElse (snap IsNot Nothing AndAlso String.Equals(snap.Resultado, "falta_chromium", StringComparison.OrdinalIgnoreCase)) Then
                causa = "Causa: falta Chromium Playwright (auto-install falló o sin red; no es cola vacía)." & vbCrLf &
                        "En el PC del técnico (cmd como admin si hace falta):" & vbCrLf &
                        "  cd /d C:\Solvirel_dodom\lornerel_robot\bin" & vbCrLf &
                        "  LorneRelRobot.exe --install" & vbCrLf &
                        "O ZIP apps: install_lornerel_robot_on_pc.cmd browsers" & vbCrLf &
                        "Confirme chrome.exe en …\lornerel_robot\ms-playwright\chromium-*\chrome-win\" & vbCrLf &
                        "Luego vuelva a Lanzar. Dist/auto-update NO trae browsers; versiones nuevas auto-instalan al arrancar."
            ElseIf soloNde100 AndAlso exitCode = 0 Then
                causa = "Rutina END100 / NDE100 terminó OK (sin subir cola)."
            ElseIf soloNde100 AndAlso (exitCode = 1 OrElse (snap IsNot Nothing AndAlso String.Equals(snap.Resultado, "error_nde100", StringComparison.OrdinalIgnoreCase))) Then
                ' An NDE100 failure is chosen by exit 1 or an error_nde100 snapshot. It points to
                ' the screenshot folder under DirBaseRobot.
                causa = "La rutina END100 / NDE100 falló o no completó. Revise el log y capturas en " & Path.Combine(DirBaseRobot, "capturas") & "."
            ElseIf exitCode = 6 Then
                ' Exit 6 means the robot found no authorised rows in its environment's database,
                ' so it never opened the browser.
                causa = "Sin Chromium ni MFA: 0 AUTORIZADOS en la BD del entorno del robot." & vbCrLf &
                         "Qué hacer: en Encolar LorneRel filtre por AUTORIZADO; si hay 0, autorice PENDIENTE. Compruebe entorno JalnoVio (PRE≠PRO)."
            ElseIf exitCode = 7 OrElse (snap IsNot Nothing AndAlso String.Equals(snap.Resultado, "sin_credenciales", StringComparison.OrdinalIgnoreCase)) Then
                ' Exit 7 or a sin_credenciales snapshot means the robot itself rejected the
                ' credentials. This can happen even after the preflight passed, or when the
                ' preflight was skipped because authPre was 0.
                causa = "Faltan credenciales LorneRel usables en este entorno BD." & vbCrLf &
                         "JalnoVio → Credenciales LorneRel… (mismo PRE/PRO que el indicador de login). Si dice «password no descifrable», alinee lornerel.crypto en %USERPROFILE%\.solvirel\credentials.local.json."
            Else
                ' Every other code, including -1, gets a generic hint.
                causa = "Revise el mensaje anterior y el log. Versión: Propiedades del exe → Detalles → ProductVersion."
            End If

            ' Only an NDE100 run with exit 0 counts as a normal finish. Every other exit within
            ' the wait gets the warning line.
            Dim txtProceso As String = If(soloNde100 AndAlso exitCode = 0,
                "El robot terminó (exit 0).",
                "⚠ El robot terminó al instante (exit " & exitCode.ToString(CultureInfo.InvariantCulture) & ").")
            Return cabeceraLanzada & vbCrLf & vbCrLf & txtProceso & vbCrLf & resumenArranque & extraOk & vbCrLf & vbCrLf & causa
            End Using
        Catch ex As Exception
            ' For start failures, a message that mentions framework, .NET or runtime adds a hint
            ' about installing the desktop runtime.
            Dim hint As String = ""
            Dim low As String = If(ex.Message, "")
            If low.IndexOf("framework", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               low.IndexOf(".NET", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               low.IndexOf("runtime", StringComparison.OrdinalIgnoreCase) >= 0 Then
                hint = vbCrLf & vbCrLf &
                       "El robot es framework-dependent (.NET 8 Desktop). Instale desde el paquete Solvirel:" & vbCrLf &
                       "  " & UrlInstalacionApps & vbCrLf &
                       "(incluye windowsdesktop-runtime-8-win-x64.exe) o desde Microsoft."
            End If
            ' psi cannot be Nothing here, because that case returned earlier. The null-safe access
            ' only protects the message text.
            Return "Error al lanzar robot: " & ex.Message & hint & vbCrLf & "Exe: " & (If(psi?.FileName, "?"))
        End Try
    End Function

    ''' <summary>Compatibilidad: copia robot junto al exe si hace falta.</summary>
    Public Function AsegurarExeJuntoAJalnoVio(Optional mostrarAvisoSiFalta As Boolean = True) As Boolean
        ' Has the same result and side effects as AsegurarRobotDisponible, including the copy into
        ' DirBinRobot.
        Return AsegurarRobotDisponible(mostrarAvisoSiFalta)
    End Function

    ''' <summary>
    ''' Garantiza exe disponible: copia automática desde repo/dist si falta en la ruta estable.
    ''' No abre el navegador solo; deja <see cref="AvisarRobotFaltanteConOpcionInstalar"/>
    ''' como opción manual.
    ''' </summary>
    Public Function AsegurarRobotDisponible(Optional mostrarAvisoSiFalta As Boolean = True) As Boolean
        ' Any existing candidate counts, including an override or a repository build output, and
        ' in that case nothing is copied.
        Dim exe = ResolverExe()

        If Not String.IsNullOrEmpty(exe) AndAlso File.Exists(exe) Then Return True

        ' Otherwise the robot is copied from a source folder (the source override, the dist folder
        ' or a build output) into the stable bin folder.
        Dim srcDir = ResolverDirectorioFuenteCopia()
        If Not String.IsNullOrEmpty(srcDir) Then
            Try
                Dim destDir As String = DirBinRobot
                If Not Directory.Exists(destDir) Then Directory.CreateDirectory(destDir)

                CopiarRobotDesde(srcDir, destDir)

                ' Success is judged only by the exe arriving in DirBinRobot. That path is also a
                ' ResolverExe candidate, so later lookups find it.
                If File.Exists(Path.Combine(destDir, NombreExeRobot)) Then
                    Try
                        ' The installed files are also mirrored into a LorneRelRobot folder next
                        ' to the running application. Errors here are ignored and do not change
                        ' the True result.
                        Dim parent As String = DirJuntoAJalnoVio()
                        If Not String.IsNullOrEmpty(parent) Then
                            Dim siblingDir As String = Path.Combine(parent, "LorneRelRobot")
                            CopiarRobotDesde(destDir, siblingDir)
                        End If
                    Catch
                    End Try
                    Return True
                End If
            Catch ex As Exception
            End Try
        End If

        ' Unforced, so the dialog appears at most once per session.
        If mostrarAvisoSiFalta Then AvisarRobotFaltanteConOpcionInstalar(Nothing, False)
        Return False
    End Function

    ''' <summary>Una sola vez por sesión: MessageBox con Sí → navegador. Primer clic del usuario = permitir popup.</summary>
    Public Sub AvisarRobotFaltanteConOpcionInstalar(Optional owner As IWin32Window = Nothing,
                                                    Optional forzar As Boolean = False)
        ' No dialog appears while the exe is present, even when forzar is True.
        Dim exe = ResolverExe()
        If Not String.IsNullOrEmpty(exe) AndAlso File.Exists(exe) Then Return
        If Not forzar AndAlso _avisoExeFaltanteMostrado Then Return

        ' Set before the dialog, so even a failed display counts as shown.
        _avisoExeFaltanteMostrado = True
        Try
            Dim txt = MensajeExeNoEncontrado(True) & vbCrLf & vbCrLf &
                      "¿Abrir ahora la página de instalación?" & vbCrLf &
                      "  " & UrlInstalacionApps
            ' Only Yes opens the installation page. Any exception while showing the dialog is
            ' swallowed.
            Dim r = LorneRel_UiDialogos.Mostrar(txt,
                "LorneRel · robot no encontrado",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Warning,
                owner)
            If r = DialogResult.Yes Then AbrirUrlInstalacionApps()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds the help text and lists every path from ListarCandidatosExe. The heading saying none
    ''' exists is accurate only when ResolverExe finds nothing, which holds for both callers in this
    ''' module.
    ''' </summary>
    Public Function MensajeExeNoEncontrado(Optional incluirCabecera As Boolean = True) As String
        Dim sb As New System.Text.StringBuilder()
        If incluirCabecera Then
            sb.AppendLine("No se encontró LorneRelRobot.exe en este PC.")
            sb.AppendLine()
            sb.AppendLine("El robot NO va en el ClickOnce de JalnoVio (~90 MB + Chromium).")
            sb.AppendLine("Hay que instalarlo una vez en la ruta estable Solvirel:")
            sb.AppendLine("  " & Path.Combine(DirBinRobot, NombreExeRobot))
            sb.AppendLine()
        End If
        sb.AppendLine("Instalación recomendada (intranet Solvirel):")
        sb.AppendLine("  " & UrlInstalacionApps)
        sb.AppendLine("  → Descargar ZIP → install_lornerel_robot_on_pc.cmd browsers")
        sb.AppendLine("  (.NET 8 Desktop x64 va incluido en el paquete)")
        sb.AppendLine()
        sb.AppendLine("Rutas probadas (ninguna existe):")
        For Each c In ListarCandidatosExe()
            sb.AppendLine("  · " & c)
        Next
        sb.AppendLine()
        sb.AppendLine("En el PC del técnico (como usuario con permiso de escritura en C:\Solvirel_dodom):")
        sb.AppendLine("  powershell -ExecutionPolicy Bypass -File " & "scripts\install_lornerel_robot_on_pc.ps1")
        sb.AppendLine("  (o copie LorneRelRobotDist\* → C:\Solvirel_dodom\lornerel_robot\bin)")
        sb.AppendLine()
        sb.AppendLine("Requisitos: .NET 8 Desktop Runtime (x64). Chromium: LorneRelRobot --install")
        sb.AppendLine("Override opcional: env LORNEREL_ROBOT_PATH o credentials.local.json → lornerel.robot.path")
        Return sb.ToString.TrimEnd()
    End Function

    ''' <summary>
    ''' Unlike AvisarRobotFaltanteConOpcionInstalar, this always shows a dialog and ignores the
    ''' once-per-session flag. The text differs depending on whether the exe already exists.
    ''' </summary>
    Public Sub GuiarInstalacionRobot(Optional owner As IWin32Window = Nothing)
        Dim exe = ResolverExe()
        Dim yaExiste As Boolean = Not String.IsNullOrEmpty(exe) AndAlso File.Exists(exe)

        Dim sb As New System.Text.StringBuilder()
        If yaExiste Then
            sb.AppendLine("LorneRelRobot ya está instalado en este PC:")
            sb.AppendLine("  " & exe)
            sb.AppendLine()
            sb.AppendLine("¿Abrir la página de instalación por si quiere actualizar el motor?")
            sb.AppendLine("  " & UrlInstalacionApps)
        Else
            sb.AppendLine("El motor LorneRelRobot no está en este PC.")
            sb.AppendLine()
            sb.AppendLine("1) Se abrirá la página de instalación Solvirel.")
            sb.AppendLine("2) Descargue el ZIP (incluye Dist + .NET 8 Desktop x64).")
            sb.AppendLine("3) Descomprima y ejecute: install_lornerel_robot_on_pc.cmd browsers")
            sb.AppendLine("4) Destino: " & Path.Combine(DirBinRobot, NombreExeRobot))
            sb.AppendLine()
            sb.AppendLine("¿Abrir ahora " & UrlInstalacionApps & " ?")
        End If

        ' Uses MessageBox directly with the given owner, which may be Nothing.
        Dim r = MessageBox.Show(owner, sb.ToString.TrimEnd(), "LorneRel · instalar robot",
                                MessageBoxButtons.YesNo,
                                If(yaExiste, MessageBoxIcon.Information, MessageBoxIcon.Question))
        If r = DialogResult.Yes Then AbrirUrlInstalacionApps()
    End Sub

    ''' <summary>
    ''' UseShellExecute True hands the URL to the system's default handler. With shell execution
    ''' off, Process.Start would try to run the URL as a program.
    ''' </summary>
    Public Sub AbrirUrlInstalacionApps()
        Try
            Process.Start(New ProcessStartInfo() With {
                .FileName = UrlInstalacionApps,
                .UseShellExecute = True
            })
        Catch ex As Exception
            ' If no browser could open, the URL is shown so the user can open it manually.
            MessageBox.Show("No se pudo abrir el navegador." & vbCrLf & vbCrLf &
                            "Abra manualmente:" & vbCrLf & UrlInstalacionApps & vbCrLf & vbCrLf &
                            ex.Message, "LorneRel · instalar robot", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub


    ''' <summary>
    ''' Returns Nothing to allow the launch, or a user-facing reason to block it. An authId of 0 or
    ''' less skips the check entirely.
    ''' </summary>
    Private Function PreflightCredencialesSiAplica(authId As Integer) As String
        If authId <= 0 Then Return Nothing
        Try
            Dim cred = LorneRel_Credenciales.Cargar(authId, Nothing)
            ' A missing or inactive record is tested first, so cred is known to be non-null in the
            ' next test.
            If cred Is Nothing OrElse Not cred.Activo Then
                Return "No se lanzó el robot: sin credenciales LorneRel activas para empleado " & authId.ToString(CultureInfo.InvariantCulture) &
                       " en " & LorneRel_Credenciales.EtiquetaEntornoPuerto() & "." & vbCrLf & vbCrLf &
                       "Abra Credenciales LorneRel…, guarde email/password Entra y reintente." & vbCrLf &
                       "(Si el indicador de login dice PRE, está en BD de pruebas: cambie a PRO.)"
            End If
            ' A blank username or plain password blocks the launch. The message treats a blank
            ' password as one that could not be decrypted.
            If String.IsNullOrWhiteSpace(cred.Username) OrElse String.IsNullOrWhiteSpace(cred.PasswordPlano) Then
                Return "No se lanzó el robot: credenciales LorneRel incompletas o password no descifrable (empleado " & authId.ToString(CultureInfo.InvariantCulture) &
                       ", " & LorneRel_Credenciales.EtiquetaEntornoPuerto() & ")." & vbCrLf & vbCrLf &
                       "Vuelva a guardar la password en Credenciales LorneRel… y compruebe lornerel.crypto en %USERPROFILE%\.solvirel\credentials.local.json."
            End If
        Catch ex As Exception
            ' A read error also blocks the launch, instead of letting the robot fail later.
            Return "No se lanzó el robot: error al leer credenciales LorneRel: " & ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies only top-level files plus the runtimes and .playwright subfolders; other subfolders
    ''' of the source are left out. Existing files are overwritten. A missing or empty source path
    ''' does nothing.
    ''' </summary>
    Private Sub CopiarRobotDesde(origenDir As String, destDir As String)
        If String.IsNullOrEmpty(origenDir) OrElse Not Directory.Exists(origenDir) Then Return
        If Not Directory.Exists(destDir) Then Directory.CreateDirectory(destDir)
        For Each fic In Directory.GetFiles(origenDir)
            Dim nombre As String = Path.GetFileName(fic)
            If Not String.IsNullOrEmpty(nombre) Then File.Copy(fic, Path.Combine(destDir, nombre), True)
        Next
        For Each carpeta In New String() {"runtimes", ".playwright"}
            Dim origenSub As String = Path.Combine(origenDir, carpeta)
            If Directory.Exists(origenSub) Then CopiarDirectorio(origenSub, Path.Combine(destDir, carpeta))
        Next
    End Sub

    ''' <summary>
    ''' Recursive copy that overwrites files. CreateDirectory does nothing when the folder already
    ''' exists.
    ''' </summary>
    Private Sub CopiarDirectorio(origen As String, destino As String)
        Directory.CreateDirectory(destino)
        For Each fic In Directory.GetFiles(origen)
            File.Copy(fic, Path.Combine(destino, Path.GetFileName(fic)), True)
        Next
        For Each dir As String In Directory.GetDirectories(origen)
            CopiarDirectorio(dir, Path.Combine(destino, Path.GetFileName(dir)))
        Next
    End Sub

    ''' <summary>
    ''' Prefers the resolved exe. Without one, it falls back to dotnet run on the project file,
    ''' passing the same arguments after --. In both cases the port and the visible flag travel as
    ''' environment variables, which requires UseShellExecute False. For example, {"--max","20"}
    ''' with port 3306 gives Arguments "--max 20" and LORNEREL_DB_PORT=3306.
    ''' </summary>
    Private Function ConstruirStartInfo(argsExtra As IList(Of String), puerto As Integer,
                                        Optional uiVisible As Boolean = False) As ProcessStartInfo
        ' Each argument is quoted separately before joining with single spaces.
        Dim args As String = String.Join(" ", argsExtra.Select(Function(a) QuoteArg(a)))
        Dim p As String = puerto.ToString(CultureInfo.InvariantCulture)
        Dim exe = ResolverExe()
        If Not String.IsNullOrEmpty(exe) Then
            Dim psi As New ProcessStartInfo() With {
                .FileName = exe,
                .Arguments = args,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .WindowStyle = ProcessWindowStyle.Hidden,
                .WorkingDirectory = Path.GetDirectoryName(exe)
            }
            psi.EnvironmentVariables("LORNEREL_DB_PORT") = p
            If uiVisible Then psi.EnvironmentVariables("LORNEREL_UI_VISIBLE") = "1"
            Return psi
        End If
        ' Returns Nothing when no project is found either, and the caller treats that as a missing
        ' robot.
        Dim csproj = ResolverCsproj()
        If String.IsNullOrEmpty(csproj) Then Return Nothing
        ' Everything after -- goes to the robot, not to dotnet. The working directory is the
        ' project folder.
        Dim argsDotnet As String = "run --project " & QuoteArg(csproj) & " -- " & args
        Dim psiDotnet As New ProcessStartInfo() With {
            .FileName = "dotnet",
            .Arguments = argsDotnet,
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .WindowStyle = ProcessWindowStyle.Hidden,
            .WorkingDirectory = Path.GetDirectoryName(csproj)
        }
        psiDotnet.EnvironmentVariables("LORNEREL_DB_PORT") = p
        If uiVisible Then psiDotnet.EnvironmentVariables("LORNEREL_UI_VISIBLE") = "1"
        Return psiDotnet
    End Function

    ''' <summary>
    ''' Wraps an argument in double quotes only when it contains a space or a quote, and escapes
    ''' inner quotes as backslash-quote. For example, a b becomes "a b" and x"y becomes "x\"y".
    ''' Nothing becomes an empty string.
    ''' </summary>
    Private Function QuoteArg(a As String) As String
        If a Is Nothing Then Return ""
        If a.IndexOfAny({" "c, """"c}) < 0 Then Return a
        Return """" & a.Replace("""", "\""") & """"
    End Function

    ''' <summary>
    ''' Returns True once the process has exited or can no longer be queried, and False if it is
    ''' still running at the deadline. The timeout is at least 1000 ms. A snapshot for this PID with
    ''' a final result (not blank, running or actualizando) gives the process 1.5 s more to exit
    ''' before polling resumes.
    ''' </summary>
    Private Function EsperarSalidaOSenalTerminal(p As Process, pid As Integer, timeoutMs As Integer) As Boolean
        Dim limite As Integer = Environment.TickCount + Math.Max(1000, timeoutMs)
        Do
            Try
                ' An exception from HasExited counts as exited, so the caller goes on to read the
                ' exit code and the snapshot.
                If p.HasExited Then Return True
            Catch
                Return True
            End Try

            Try
                Dim snap = LorneRel_ArranqueEstado.Leer()
                ' Matching on the PID ignores a snapshot left behind by an earlier run.
                If snap IsNot Nothing AndAlso snap.Pid = pid _
                   AndAlso Not String.IsNullOrWhiteSpace(snap.Resultado) _
                   AndAlso Not String.Equals(snap.Resultado, "running", StringComparison.OrdinalIgnoreCase) _
                   AndAlso Not String.Equals(snap.Resultado, "actualizando", StringComparison.OrdinalIgnoreCase) Then
                    ' If the process is still alive after these 1.5 s, the loop continues until
                    ' the deadline.
                    Try : p.WaitForExit(1500) : Catch : End Try
                    Try
                        If p.HasExited Then Return True
                    Catch
                        Return True
                    End Try
                End If
            Catch
            End Try

            ' For example, timeoutMs 10000 sets the deadline 10000 ms ahead, giving about 50
            ' sleeps of 200 ms. The last sleep is shortened to the remaining time.
            Dim restante As Integer = limite - Environment.TickCount
            If restante <= 0 Then Return False
            ' DoEvents keeps the calling form repainting while this runs on the UI thread. Other
            ' event handlers can also run during the wait.
            Try : Application.DoEvents() : Catch : End Try
            Threading.Thread.Sleep(Math.Min(200, restante))
        Loop
    End Function

#Region "Resolución del exe"

    ''' <summary>
    ''' Directory of the running application, tried in this order: StartupPath, then BaseDirectory,
    ''' then the executing assembly's folder. Returns Nothing if all three fail.
    ''' </summary>
    Public Function DirJuntoAJalnoVio() As String
        Try
            Dim sp = Application.StartupPath
            If Not String.IsNullOrWhiteSpace(sp) AndAlso Directory.Exists(sp) Then
                Return sp
            End If
        Catch
        End Try

        Try
            Dim bd = AppDomain.CurrentDomain.BaseDirectory
            If Not String.IsNullOrWhiteSpace(bd) AndAlso Directory.Exists(bd) Then
                ' BaseDirectory usually ends with a separator. Trimming it gives the same form as
                ' the other two results.
                Return bd.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            End If
        Catch
        End Try

        Try
            Dim loc = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            If Not String.IsNullOrEmpty(loc) Then Return loc
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first existing candidate in priority order, or Nothing if none exists.
    ''' </summary>
    Public Function ResolverExe() As String
        For Each c In ListarCandidatosExe()
            If File.Exists(c) Then Return c
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The list order is the priority: override, stable bin folder, base folder, next to the
    ''' running application, then repository dist and build outputs. Paths are trimmed and
    ''' de-duplicated case-insensitively, so a repeated path keeps its first position.
    ''' </summary>
    Public Function ListarCandidatosExe() As List(Of String)
        Dim lista As New List(Of String)
        Dim ya As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim add As Action(Of String) =
            Sub(p)
                If String.IsNullOrWhiteSpace(p) Then Return
                Dim t = p.Trim()
                If ya.Contains(t) Then Return
                ya.Add(t)
                lista.Add(t)
            End Sub

        Dim ovr = LeerRutaOverride()
        If Not String.IsNullOrEmpty(ovr) Then
            ' An override that names an existing folder gets the exe name appended. Anything else
            ' is taken as the full exe path, even if it does not exist.
            If Directory.Exists(ovr) Then
                add.Invoke(Path.Combine(ovr, NombreExeRobot))
            Else
                add.Invoke(ovr)
            End If
        End If

        add.Invoke(Path.Combine(DirBinRobot, NombreExeRobot))
        add.Invoke(Path.Combine(DirBaseRobot, NombreExeRobot))

        Dim parentDir = DirJuntoAJalnoVio()
        If Not String.IsNullOrEmpty(parentDir) Then
            add.Invoke(Path.Combine(parentDir, "LorneRelRobot", NombreExeRobot))
            add.Invoke(Path.Combine(parentDir, NombreExeRobot))
        End If

        ' Repository outputs come last, with Release before Debug and win-x64 before plain net8.0.
        Dim repo = ResolverRaizRepo()
        If Not String.IsNullOrEmpty(repo) Then
            add.Invoke(Path.Combine(repo, "LorneRelRobotDist", NombreExeRobot))
            add.Invoke(Path.Combine(repo, "LorneRelRobot", "bin", "Release", "net8.0", "win-x64", NombreExeRobot))
            add.Invoke(Path.Combine(repo, "LorneRelRobot", "bin", "Release", "net8.0", NombreExeRobot))
            add.Invoke(Path.Combine(repo, "LorneRelRobot", "bin", "Debug", "net8.0", "win-x64", NombreExeRobot))
            add.Invoke(Path.Combine(repo, "LorneRelRobot", "bin", "Debug", "net8.0", NombreExeRobot))
        End If

        Return lista
    End Function

    ''' <summary>
    ''' Source for the auto-copy. The source override is used only when its folder holds the exe.
    ''' Otherwise the repository dist folder is tried, then the build outputs in the same order as
    ''' the candidates. Returns Nothing when no repository root is found.
    ''' </summary>
    Private Function ResolverDirectorioFuenteCopia() As String
        Dim src = LeerSourceOverride()
        If Not String.IsNullOrEmpty(src) AndAlso Directory.Exists(src) AndAlso
           File.Exists(Path.Combine(src, NombreExeRobot)) Then
            Return src
        End If

        Dim repo = ResolverRaizRepo()
        If String.IsNullOrEmpty(repo) Then Return Nothing

        Dim distDir = Path.Combine(repo, "LorneRelRobotDist")
        If File.Exists(Path.Combine(distDir, NombreExeRobot)) Then Return distDir

        For Each relSub In New String() {
            Path.Combine("LorneRelRobot", "bin", "Release", "net8.0", "win-x64"),
            Path.Combine("LorneRelRobot", "bin", "Release", "net8.0"),
            Path.Combine("LorneRelRobot", "bin", "Debug", "net8.0", "win-x64"),
            Path.Combine("LorneRelRobot", "bin", "Debug", "net8.0")
        }
            Dim dirFuente As String = Path.Combine(repo, relSub)
            If File.Exists(Path.Combine(dirFuente, NombreExeRobot)) Then Return dirFuente
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The environment variable wins over the JSON file. Surrounding quotes are stripped, for
    ''' example a pasted value of "C:\x\LorneRelRobot.exe" including the quotes.
    ''' </summary>
    Private Function LeerRutaOverride() As String
        Try
            Dim env = Environment.GetEnvironmentVariable("LORNEREL_ROBOT_PATH")
            If Not String.IsNullOrWhiteSpace(env) Then Return env.Trim().Trim(""""c)
        Catch
        End Try
        ' A blank environment variable counts as unset, and the path field of the credentials file
        ' is used instead.
        Return LeerCampoCredencialesRobot("path")
    End Function

    Private Function LeerSourceOverride() As String
        Try
            Dim env = Environment.GetEnvironmentVariable("LORNEREL_ROBOT_SOURCE")
            ' Same precedence as LeerRutaOverride, using LORNEREL_ROBOT_SOURCE and the source
            ' field.
            If Not String.IsNullOrWhiteSpace(env) Then Return env.Trim().Trim(""""c)
        Catch
        End Try
        Return LeerCampoCredencialesRobot("source")
    End Function

    ''' <summary>
    ''' Reads the value with regular expressions, not a JSON parser. It first tries a flat key such
    ''' as "lornerel.robot.path", then a nested "lornerel.robot" object holding "path".
    ''' </summary>
    Private Function LeerCampoCredencialesRobot(campo As String) As String
        Try
            Dim p = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),
                                 ".solvirel", "credentials.local.json")
            ' A missing credentials file in the user profile means no override.
            If Not File.Exists(p) Then Return Nothing
            Dim txt = File.ReadAllText(p)

            Dim keyDot As String = "lornerel.robot." & campo
            ' The value is captured up to the next double quote. A blank value counts as absent,
            ' and the nested-object form is tried next.
            Dim rxDot = Text.RegularExpressions.Regex.Match(
                txt, """" & Text.RegularExpressions.Regex.Escape(keyDot) & """\s*:\s*""([^""]*)""",
                Text.RegularExpressions.RegexOptions.IgnoreCase)
            If rxDot.Success AndAlso Not String.IsNullOrWhiteSpace(rxDot.Groups(1).Value) Then
                Return rxDot.Groups(1).Value.Trim()
            End If

            ' The object body ends at the first closing brace, so the field must sit directly
            ' inside that object.
            Dim rxObj = Text.RegularExpressions.Regex.Match(
                txt, """lornerel\.robot""\s*:\s*\{([^}]*)\}",
                Text.RegularExpressions.RegexOptions.IgnoreCase Or
                Text.RegularExpressions.RegexOptions.Singleline)
            If Not rxObj.Success Then Return Nothing
            Dim bloque As String = rxObj.Groups(1).Value
            Dim rxInner = Text.RegularExpressions.Regex.Match(
                bloque, """" & Text.RegularExpressions.Regex.Escape(campo) & """\s*:\s*""([^""]*)""",
                Text.RegularExpressions.RegexOptions.IgnoreCase)
            If rxInner.Success AndAlso Not String.IsNullOrWhiteSpace(rxInner.Groups(1).Value) Then
                Return rxInner.Groups(1).Value.Trim()
            End If
        Catch
        End Try
        ' A read or regex error also ends here, with the same result as a missing value.
        Return Nothing
    End Function

    ''' <summary>
    ''' Used only by the dotnet run fallback in ConstruirStartInfo.
    ''' </summary>
    Private Function ResolverCsproj() As String
        Dim repo = ResolverRaizRepo()
        If String.IsNullOrEmpty(repo) Then Return Nothing
        Dim cs = Path.Combine(repo, "LorneRelRobot", "LorneRelRobot.csproj")
        Return If(File.Exists(cs), cs, Nothing)
    End Function

    ''' <summary>
    ''' Walks up from the executing assembly's folder and returns the first directory containing
    ''' LorneRelRobot\LorneRelRobot.csproj. If none matches, a fixed fallback directory is tried,
    ''' and Nothing is returned when that also lacks the project.
    ''' </summary>
    Private Function ResolverRaizRepo() As String
        Try
            Dim dir = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            ' i from 0 to 6 checks at most seven directories. The loop stops early at the drive
            ' root, where the parent is Nothing.
            For i As Integer = 0 To 6
                If String.IsNullOrEmpty(dir) Then Exit For
                If File.Exists(Path.Combine(dir, "LorneRelRobot", "LorneRelRobot.csproj")) Then Return dir
                If File.Exists(Path.Combine(dir, "JalnoVio.vbproj")) AndAlso
                   File.Exists(Path.Combine(dir, "LorneRelRobot", "LorneRelRobot.csproj")) Then
                    Return dir
                End If
                dir = Directory.GetParent(dir)?.FullName
            Next
        Catch
        End Try
        Dim legacy As String = "c:\Users\dev.user\source\repos\JalnoVio\JalnoVio"
        If File.Exists(Path.Combine(legacy, "LorneRelRobot", "LorneRelRobot.csproj")) Then Return legacy
        Return Nothing
    End Function

#End Region

End Module
