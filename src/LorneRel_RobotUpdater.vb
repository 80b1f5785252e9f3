' Checks a remote manifest for a different robot build and, with the user's consent, downloads,
' unpacks and installs it into the fixed bin folder. ComprobarYAplicarSiHaceFalta drives the whole
' sequence: local version from the exe, manifest via DescargarTexto, comparison through
' Normalizar, and a confirmation dialog. It then runs DescargarFichero, extraction, ResolverDist
' and CopiarDistABin. Every outcome, failures included, comes back in a Resultado whose flags
' record how far the run got. Both downloads run on worker tasks with fixed time limits while the
' caller blocks waiting.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Comprueba GET latest.json al abrir Dodo; si hay versión nueva,
''' descarga, extrae e instala el robot en bin\ (sobrescribiendo exe/dll, copiando Dist\).
''' </summary>
Public Module LorneRel_RobotUpdater

    Public Const LatestUrl As String = "https://apps.robot-updates.example/LorneRelRobot/latest.json"
    Public Const ZipUrlDefault As String =
        "https://apps.robot-updates.example/LorneRelRobot/LorneRelRobotDist.zip"

    Private Const TimeoutLatestMs As Integer = 20000
    Private Const TimeoutZipMs As Integer = 600000 ' 10 min para ~145 MB

    ''' <summary>
    ''' Comprobado turns true once the manifest was read, HayUpdate once the versions differ, and
    ''' Actualizado only after the files were copied. Every return path sets Mensaje to describe
    ''' where the run stopped.
    ''' </summary>
    Public NotInheritable Class Resultado
        Public Property Comprobado As Boolean
        Public Property HayUpdate As Boolean
        Public Property Actualizado As Boolean
        Public Property VersionLocal As String = ""
        Public Property VersionRemota As String = ""
        Public Property Mensaje As String = ""
    End Class

    Public Function ComprobarYAplicarSiHaceFalta(Optional ByVal forzar As Boolean = False,
                                                  Optional ByVal owner As System.Windows.Forms.IWin32Window = Nothing) _
        As Resultado

        Dim r As New Resultado()
        Try

            ' forzar only bypasses the LORNEREL_SKIP_UPDATE check, where "1" or "true" in any case
            ' skips the run; the user is still asked before anything is installed.
            If Not forzar Then
                Dim skip = Environment.GetEnvironmentVariable("LORNEREL_SKIP_UPDATE")
                If String.Equals(skip, "1", StringComparison.OrdinalIgnoreCase) _
                    OrElse String.Equals(skip, "true", StringComparison.OrdinalIgnoreCase) Then
                    r.Mensaje = "Update omitido (LORNEREL_SKIP_UPDATE)."
                    Return r
                End If
            End If

            Dim exeLocal = Path.Combine("C:\Solvirel_dodom\lornerel_robot\bin", "LorneRelRobot.exe")
            ' LeerProductVersion returns "(no instalado)" for a missing exe and an empty string
            ' when no version is readable; both count as a fresh install further down.
            r.VersionLocal = LeerProductVersion(exeLocal)

            Dim json As String = DescargarTexto(LatestUrl)
            ' Only an empty body lands here. Network failures and the 20 s timeout throw from
            ' DescargarTexto and end in the outer Catch.
            If String.IsNullOrWhiteSpace(json) Then
                r.Mensaje = "No se pudo leer latest.json (red). Se usa la versión local."
                Return r
            End If

            r.Comprobado = True
            r.VersionRemota = ExtraerJsonString(json, "productVersion", "ProductVersion")
            Dim zipUrl = ExtraerJsonString(json, "zipUrl", "ZipUrl")
            If String.IsNullOrWhiteSpace(zipUrl) Then zipUrl = ZipUrlDefault

            If String.IsNullOrWhiteSpace(r.VersionRemota) Then
                r.Mensaje = "latest.json sin productVersion."
                Return r
            End If

            ' Any difference counts as an update, not only a newer remote version. For example,
            ' local "1.4.0+ABCDEF1234567" and remote "1.4.0+abcdef123456789" both normalize to
            ' "abcdef123456", so they count as equal.
            If String.Equals(Normalizar(r.VersionLocal), Normalizar(r.VersionRemota), StringComparison.Ordinal) Then
                r.Mensaje = "Robot al día (" & r.VersionLocal & ")."
                Return r
            End If

            r.HayUpdate = True

            Dim esInstalacion As Boolean =
                String.IsNullOrWhiteSpace(r.VersionLocal) OrElse
                r.VersionLocal.IndexOf("no instalado", StringComparison.OrdinalIgnoreCase) >= 0

            Dim tituloUi = If(esInstalacion, "LorneRelRobot · instalar", "LorneRelRobot · actualización")
            Dim preguntaUi As String =
                (If(esInstalacion,
                    "LorneRelRobot no está instalado en este PC." & vbCrLf & vbCrLf,
                    "Hay una versión nueva de LorneRelRobot en apps.robot-updates.example." & vbCrLf & vbCrLf) &
                    "Local:  " & If(String.IsNullOrWhiteSpace(r.VersionLocal), "(no instalado)", r.VersionLocal) & vbCrLf &
                    "Remota: " & r.VersionRemota & vbCrLf & vbCrLf &
                    "¿Descargar e instalar ahora en C:\Solvirel_dodom\lornerel_robot\bin ?" & vbCrLf &
                    "(~145 MB; JalnoVio esperará la descarga — NO es MFA; " &
                    "el móvil no sonará hasta que el exe arranque)")

            Dim resp = LorneRel_UiDialogos.Mostrar(
                preguntaUi,
                tituloUi,
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question,
                owner)

            ' Any answer other than Yes leaves bin untouched while still reporting that an update
            ' exists.
            If resp <> DialogResult.Yes Then
                r.Mensaje = "Update disponible (" & r.VersionRemota & ") — aplazado por el usuario."
                Return r
            End If

            r.Mensaje = "Actualizando robot " & r.VersionLocal & " → " & r.VersionRemota & "…"
            ' The Finally below restores the cursor on every exit from this block, including early
            ' returns and exceptions.
            Cursor.Current = Cursors.WaitCursor
            Try

                Dim staging = Path.Combine("C:\Solvirel_dodom\lornerel_robot", "update_staging_nd")
                ' Leftovers from an earlier run are removed best-effort, and CreateDirectory then
                ' succeeds whether or not the folder still exists.
                If Directory.Exists(staging) Then
                    Try : Directory.Delete(staging, True) : Catch : End Try
                End If
                Directory.CreateDirectory(staging)

                Dim zipPath = Path.Combine(staging, "LorneRelRobotDist.zip")
                DescargarFichero(zipUrl, zipPath)
                ' A missing file, or one under 1,000,000 bytes, is treated as a truncated download
                ' and stops the run before bin is touched.
                If Not File.Exists(zipPath) OrElse New FileInfo(zipPath).Length < 1000000L Then
                    r.Mensaje = "ZIP incompleto; no se actualizó."
                    Return r
                End If

                Dim extractDir = Path.Combine(staging, "extract")
                Directory.CreateDirectory(extractDir)
                ZipFile.ExtractToDirectory(zipPath, extractDir)

                Dim srcDist As String = ResolverDist(extractDir)
                If String.IsNullOrEmpty(srcDist) Then
                    r.Mensaje = "ZIP sin Dist/LorneRelRobot.exe."
                    Return r
                End If

                Dim binDir = "C:\Solvirel_dodom\lornerel_robot\bin"
                Directory.CreateDirectory(binDir)
                ' Files are overwritten in place. The version is then read back from the copied
                ' exe, so VersionLocal reports what actually landed in bin.
                CopiarDistABin(srcDist, binDir)

                Dim vNuevo = LeerProductVersion(Path.Combine(binDir, "LorneRelRobot.exe"))
                r.Actualizado = True
                r.VersionLocal = vNuevo
                r.Mensaje = "Robot actualizado a " & vNuevo & "."
                Return r

            Finally
                Cursor.Current = Cursors.Default
            End Try

        Catch ex As Exception
            r.Mensaje = "Update no aplicado: " & ex.Message
            Return r
        End Try
    End Function

    Public Function LeerProductVersion(ByVal exePath As String) As String
        Try
            If String.IsNullOrEmpty(exePath) OrElse Not File.Exists(exePath) Then Return "(no instalado)"
            Dim fvi = FileVersionInfo.GetVersionInfo(exePath)
            If Not String.IsNullOrWhiteSpace(fvi.ProductVersion) Then
                Return fvi.ProductVersion.Trim()
            End If
        Catch
        End Try
        Return ""
    End Function

    Private Function Normalizar(ByVal v As String) As String
        If String.IsNullOrWhiteSpace(v) Then Return ""
        ' When a "+" followed by 7 to 40 hex digits is present, only that hash is compared, cut to
        ' 12 characters and lowercased. Otherwise the whole trimmed, lowercased string is
        ' compared, so "V1.2" matches "v1.2 ".
        Dim m = Regex.Match(v.Trim(), "\+([0-9a-fA-F]{7,40})")
        If m.Success Then
            Dim sha = m.Groups(1).Value
            Return sha.Substring(0, Math.Min(12, sha.Length)).ToLowerInvariant()
        End If
        Return v.Trim().ToLowerInvariant()
    End Function

    Private Function DescargarTexto(ByVal url As String) As String
        Dim tarea = Task.Run(Function()
                                 Using wc As New WebClient()
                                     wc.Encoding = Encoding.UTF8
                                     Return wc.DownloadString(url)
                                 End Using
                             End Function)
        ' Wait returns False on timeout but does not cancel the task, which may keep running in
        ' the background. A faulted download makes Wait throw instead.
        If Not tarea.Wait(TimeoutLatestMs) Then
            Throw New TimeoutException("Timeout " & (TimeoutLatestMs \ 1000).ToString(Globalization.CultureInfo.InvariantCulture) & "s al leer " & url)
        End If
        Return tarea.Result
    End Function

    Private Sub DescargarFichero(ByVal url As String, ByVal dest As String)
        Using wc As New WebClient()
            Dim tarea = Task.Run(Function() wc.DownloadFileTaskAsync(url, dest))
            If Not tarea.Wait(TimeoutZipMs) Then
                ' CancelAsync stops the in-flight download before the timeout is reported to the
                ' caller.
                wc.CancelAsync()
                Throw New TimeoutException("Timeout " & (TimeoutZipMs \ 1000).ToString(Globalization.CultureInfo.InvariantCulture) & "s al descargar " & url)
            End If
            tarea.GetAwaiter().GetResult()
        End Using
    End Sub

    Private Function ExtraerJsonString(ByVal json As String, ByVal camel As String, ByVal pascal As String) As String
        ' The capture accepts backslash escapes, and Regex.Unescape turns them into plain
        ' characters, so "a\/b.zip" becomes "a/b.zip". The key names go through Regex.Escape so
        ' they match literally.
        Dim m = Regex.Match(json,
            """(?:" & Regex.Escape(camel) & "|" & Regex.Escape(pascal) & ")""\s*:\s*""((?:\\.|[^""])*)""",
            RegexOptions.IgnoreCase)
        If Not m.Success Then Return ""
        Return Regex.Unescape(m.Groups(1).Value)
    End Function

    Private Function ResolverDist(ByVal extractDir As String) As String
        ' The search order is extract\Dist, then the extract root, then each immediate subfolder
        ' and its Dist; the first folder holding LorneRelRobot.exe wins. Nothing is returned if
        ' none matches, and only one level of subfolders is searched.
        Dim candidata = Path.Combine(extractDir, "Dist")
        If File.Exists(Path.Combine(candidata, "LorneRelRobot.exe")) Then Return candidata
        If File.Exists(Path.Combine(extractDir, "LorneRelRobot.exe")) Then Return extractDir
        For Each sub_ As String In Directory.GetDirectories(extractDir)
            If File.Exists(Path.Combine(sub_, "LorneRelRobot.exe")) Then Return sub_
            Dim d = Path.Combine(sub_, "Dist")
            If File.Exists(Path.Combine(d, "LorneRelRobot.exe")) Then Return d
        Next
        Return Nothing
    End Function

    Private Sub CopiarDistABin(ByVal origen As String, ByVal destino As String)
        For Each f As String In Directory.GetFiles(origen)
            Dim nombre = Path.GetFileName(f)
            ' Files whose names start with windowsdesktop-runtime- are left out of the copy.
            If nombre.StartsWith("windowsdesktop-runtime-", StringComparison.OrdinalIgnoreCase) Then Continue For
            File.Copy(f, Path.Combine(destino, nombre), True)
        Next
        ' Only these two subfolders are copied. Each is deleted first so that files missing from
        ' the new build do not linger; any other subfolder of the source is ignored.
        For Each carpeta In {"runtimes", ".playwright"}
            Dim src = Path.Combine(origen, carpeta)
            If Not Directory.Exists(src) Then Continue For
            Dim dst = Path.Combine(destino, carpeta)
            If Directory.Exists(dst) Then Directory.Delete(dst, True)
            CopiarDir(src, dst)
        Next
    End Sub

    Private Sub CopiarDir(ByVal origen As String, ByVal destino As String)
        ' Copies recursively and keeps the folder structure, overwriting existing files.
        Directory.CreateDirectory(destino)
        For Each f As String In Directory.GetFiles(origen)
            File.Copy(f, Path.Combine(destino, Path.GetFileName(f)), True)
        Next
        For Each d As String In Directory.GetDirectories(origen)
            CopiarDir(d, Path.Combine(destino, Path.GetFileName(d)))
        Next
    End Sub

End Module
