' Reads the robot's last-start status file and turns it into the text of a popup shown when the
' robot did not start. Leer loads the JSON text from a fixed path and pulls out each field with
' the regex-based ExtraerString, parsing integers with the invariant culture and the timestamp
' with ParseUtc. FormatearParaUi then chooses one explanation from the snapshot and the process
' exit code, and appends the database environment and log path when they are present. A missing,
' blank or unreadable file yields a Snapshot holding only its defaults rather than an error.
Option Strict On
Option Explicit On

''' <summary>
''' Lee <c>lornerel_robot/estado/ultimo_arranque.json</c> escrito por LorneRelRobot.
''' </summary>
Public Module LorneRel_ArranqueEstado

    Public Const NombreFichero As String = "ultimo_arranque.json"

    ''' <summary>
    ''' The path is built on every access from a fixed folder plus NombreFichero, and no other
    ''' location is checked.
    ''' </summary>
    Public ReadOnly Property RutaFichero As String
        Get
            Return System.IO.Path.Combine("C:\Solvirel_dodom\lornerel_robot\estado", NombreFichero)
        End Get
    End Property

    ''' <summary>
    ''' The defaults mean the value was not reported: empty strings, ExitCode -1, Pid 0 and a null
    ''' timestamp.
    ''' </summary>
    Public NotInheritable Class Snapshot
        Public Property Resultado As String = ""
        Public Property ExitCode As Integer = -1
        Public Property Mensaje As String = ""
        Public Property EntornoBd As String = ""
        Public Property Log As String = ""
        Public Property Pid As Integer
        Public Property TimestampUtc As DateTimeOffset?
    End Class

    Public Function Leer() As Snapshot
        Dim snap As New Snapshot()
        Try
            ' Each early return and the empty Catch hand back the same Snapshot, so an exception
            ' part-way through keeps the fields already set and leaves the rest at their defaults.
            If Not System.IO.File.Exists(RutaFichero) Then Return snap
            Dim texto = System.IO.File.ReadAllText(RutaFichero, System.Text.Encoding.UTF8)
            If String.IsNullOrWhiteSpace(texto) Then Return snap

            snap.Resultado = ExtraerString(texto, "resultado", "Resultado", "")
            snap.Mensaje = ExtraerString(texto, "mensaje", "Mensaje", "")
            snap.EntornoBd = ExtraerString(texto, "entornoBd", "EntornoBd", "")
            snap.Log = ExtraerString(texto, "log", "Log", "")
            ' The default text "-1" keeps ExitCode at -1 when the key is absent or null, and a
            ' bare number such as 6 in the file parses to 6.
            Integer.TryParse(ExtraerString(texto, "exitCode", "ExitCode", "-1"),
                Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, snap.ExitCode)
            Integer.TryParse(ExtraerString(texto, "pid", "Pid", "0"),
                Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, snap.Pid)
            snap.TimestampUtc = ParseUtc(ExtraerString(texto, "timestampUtc", "TimestampUtc", ""))
        Catch
        End Try
        Return snap
    End Function

    ''' <summary>Texto amigable para el popup "no inicio el robot".</summary>
    Public Function FormatearParaUi(snap As Snapshot, Optional exitCodeProceso As Integer = -1) As String
        Dim sb As New Text.StringBuilder()
        ' A null snap is accepted, because each access uses ?. and so a null snapshot behaves like
        ' an empty one.
        Dim resultado = If(snap?.Resultado, "")
        ' True when the robot reported falta_chromium, or when the process exited with 2 and the
        ' message names the browser or its package folder.
        Dim faltaBrowser =
            String.Equals(resultado, "falta_chromium", StringComparison.OrdinalIgnoreCase) OrElse
            (exitCodeProceso = 2 AndAlso
             ((If(snap?.Mensaje, "").IndexOf("Chromium", StringComparison.OrdinalIgnoreCase) >= 0) OrElse
              (If(snap?.Mensaje, "").IndexOf("Playwright", StringComparison.OrdinalIgnoreCase) >= 0) OrElse
              (If(snap?.Mensaje, "").IndexOf("ms-playwright", StringComparison.OrdinalIgnoreCase) >= 0)))

        ' The branches are tried in order, so a non-blank robot message wins over every exit code;
        ' for example, exit code 6 with an empty message gives the two no-authorized-items lines,
        ' while the same code with a message shows only that message.
        If snap IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(snap.Mensaje) Then
            sb.AppendLine(snap.Mensaje.Trim())
        ElseIf exitCodeProceso = 10 Then
            sb.AppendLine("El robot se está auto-actualizando y se relanzará solo.")
        ElseIf exitCodeProceso = 6 Then
            sb.AppendLine("0 items AUTORIZADOS en la BD del entorno actual.")
            sb.AppendLine("Autorice en Encolar LorneRel o cambie PRE↔PRO si la cola está en el otro entorno.")
        ElseIf exitCodeProceso = 4 Then
            sb.AppendLine("Error al leer la cola (BD / red / VPN).")
        ElseIf String.Equals(resultado, "error_nde100", StringComparison.OrdinalIgnoreCase) OrElse
               (exitCodeProceso = 1 AndAlso (If(snap?.Mensaje, "").IndexOf("NDE100", StringComparison.OrdinalIgnoreCase) >= 0)) Then
            sb.AppendLine("Rutina END100 / NDE100 falló o no completó.")
        ElseIf faltaBrowser OrElse exitCodeProceso = 2 Then
            sb.AppendLine("Falta Chromium Playwright (auto-install falló o sin red).")
            sb.AppendLine("Ejecute: C:\Solvirel_dodom\lornerel_robot\bin\LorneRelRobot.exe --install")
            sb.AppendLine("O desde el ZIP: install_lornerel_robot_on_pc.cmd browsers")
            sb.AppendLine("Confirme: …\lornerel_robot\ms-playwright\chromium-*\chrome-win\chrome.exe")
        ElseIf exitCodeProceso <> 0 Then
            sb.AppendLine("El robot salió con código " & exitCodeProceso.ToString(Globalization.CultureInfo.InvariantCulture) & ".")
        Else
            sb.AppendLine("Salida inmediata sin mensaje (revise logs en " &
                System.IO.Path.Combine("C:\Solvirel_dodom\lornerel_robot", "logs") & ").")
        End If

        If snap IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(snap.EntornoBd) Then
                sb.AppendLine("Entorno BD robot: " & snap.EntornoBd)
            End If
            If Not String.IsNullOrWhiteSpace(snap.Log) Then
                sb.AppendLine("Log: " & snap.Log)
            End If
        End If

        ' TrimEnd removes the line break left by the last AppendLine.
        Return sb.ToString().TrimEnd()
    End Function

    ' ── Extractor JSON mínimo (sin dependencia extra) ──
    Private Function ExtraerString(json As String, camel As String, pascal As String, defecto As String) As String
        ' "camel":"valor" o "Pascal":"valor"
        Dim m = System.Text.RegularExpressions.Regex.Match(json,
            """(?:" & System.Text.RegularExpressions.Regex.Escape(camel) & "|" &
            System.Text.RegularExpressions.Regex.Escape(pascal) &
            ")""\s*:\s*""((?:\\.|[^""])*)""",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' The first pattern accepts only a quoted value, and it treats a backslash pair such as \"
        ' as one unit so that an escaped quote does not end the match; when it fails, this pattern
        ' takes a bare integer or null instead. IgnoreCase makes any casing of the key match, and
        ' the first occurrence in the text wins.
        If Not m.Success Then
            m = System.Text.RegularExpressions.Regex.Match(json,
                """(?:" & System.Text.RegularExpressions.Regex.Escape(camel) & "|" &
                System.Text.RegularExpressions.Regex.Escape(pascal) &
                ")""\s*:\s*(-?\d+|null)",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Both null and an absent key return defecto, while "pid": 1234 returns "1234".
            If m.Success AndAlso Not String.Equals(m.Groups(1).Value, "null", StringComparison.OrdinalIgnoreCase) Then
                Return m.Groups(1).Value
            End If
            Return defecto
        End If
        ' Regex.Unescape turns escapes such as a doubled backslash in a Windows path into one
        ' character, and it follows .NET regex escape rules rather than JSON's.
        Return System.Text.RegularExpressions.Regex.Unescape(m.Groups(1).Value)
    End Function

    ''' <summary>
    ''' Blank or unparseable text gives Nothing, and RoundtripKind keeps the offset written in the
    ''' text instead of converting it to local time.
    ''' </summary>
    Private Function ParseUtc(s As String) As DateTimeOffset?
        If String.IsNullOrWhiteSpace(s) Then Return Nothing
        Dim t As DateTimeOffset
        If DateTimeOffset.TryParse(s, Globalization.CultureInfo.InvariantCulture,
            Globalization.DateTimeStyles.RoundtripKind, t) Then Return t
        Return Nothing
    End Function

End Module
