' LorneRelRobot (sustituto): ficheros de estado y log en las carpetas que JalnoVio vigila
' (LorneRel_ArranqueEstado, LorneRel_MfaEstado, LorneRel_RobotLauncher). NO es el robot real.
Imports System.Runtime.InteropServices

''' <summary>
''' Escribe <c>estado\ultimo_arranque.json</c>, <c>estado\mfa.json</c> y el log de la ejecución.
''' Las rutas son las mismas cadenas fijas que usa JalnoVio. Fuera de Windows (Mono, sin MONO_IOMAP)
''' esas cadenas son nombres relativos al directorio de trabajo de JalnoVio, que lanza el robot con
''' otro directorio de trabajo (el del exe): por eso se toman respecto al directorio del proceso padre.
''' </summary>
Friend NotInheritable Class EstadoRobot

    Private Const DirEstado As String = "C:\Solvirel_dodom\lornerel_robot\estado"
    Private Const DirLogs As String = "C:\Solvirel_dodom\lornerel_robot\logs"

    Private ReadOnly _pid As Integer = Process.GetCurrentProcess().Id
    Private ReadOnly _dirEstado As String
    Private ReadOnly _rutaLog As String

    Public Sub New()
        _dirEstado = RutaComoJalnoVio(DirEstado)
        Dim carpetaLogs As String = RutaComoJalnoVio(DirLogs)
        Directory.CreateDirectory(_dirEstado)
        Directory.CreateDirectory(carpetaLogs)
        _rutaLog = Path.Combine(carpetaLogs, "LorneRelRobot_" & DateTime.Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) &
                                "_" & _pid.ToString(CultureInfo.InvariantCulture) & ".log")
    End Sub

    Public Sub Log(linea As String)
        Dim txt As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "  " & linea
        Console.WriteLine(txt)
        Try
            File.AppendAllText(_rutaLog, txt & Environment.NewLine, New UTF8Encoding(False))
        Catch
        End Try
    End Sub

    ''' <summary>Campos que lee LorneRel_ArranqueEstado.Leer.</summary>
    Public Sub EscribirArranque(resultado As String, exitCode As Integer, mensaje As String, entornoBd As String)
        Dim sb As New StringBuilder()
        sb.AppendLine("{")
        sb.AppendLine("  ""resultado"": " & Json(resultado) & ",")
        sb.AppendLine("  ""exitCode"": " & exitCode.ToString(CultureInfo.InvariantCulture) & ",")
        sb.AppendLine("  ""mensaje"": " & Json(mensaje) & ",")
        sb.AppendLine("  ""entornoBd"": " & Json(entornoBd) & ",")
        sb.AppendLine("  ""log"": " & Json(_rutaLog) & ",")
        sb.AppendLine("  ""pid"": " & _pid.ToString(CultureInfo.InvariantCulture) & ",")
        sb.AppendLine("  ""timestampUtc"": " & Json(DateTimeOffset.UtcNow.ToString("o", CultureInfo.InvariantCulture)))
        sb.AppendLine("}")
        Escribir("ultimo_arranque.json", sb.ToString())
    End Sub

    ''' <summary>
    ''' El sustituto nunca inicia sesión, así que no hay MFA que esperar: deja mfa.json en idle
    ''' (el estado en que JalnoVio no muestra la ventana MFA). LorneRel_MfaEstado lee los valores
    ''' entre comillas sin escapes, por eso el mensaje va sin comillas.
    ''' </summary>
    Public Sub EscribirMfaSinLogin(authId As Integer, mensaje As String)
        Dim sb As New StringBuilder()
        sb.AppendLine("{")
        sb.AppendLine("  ""estado"": ""idle"",")
        sb.AppendLine("  ""tipo"": ""number_matching"",")
        sb.AppendLine("  ""numero"": """",")
        sb.AppendLine("  ""mensaje"": " & Json(mensaje.Replace("""", "'")) & ",")
        sb.AppendLine("  ""authId"": " & Math.Max(authId, 0).ToString(CultureInfo.InvariantCulture) & ",")
        sb.AppendLine("  ""timestampUtc"": " & Json(DateTimeOffset.UtcNow.ToString("o", CultureInfo.InvariantCulture)) & ",")
        sb.AppendLine("  ""expiresUtc"": null")
        sb.AppendLine("}")
        Escribir("mfa.json", sb.ToString())
    End Sub

    ''' <summary>Como LorneRel_MfaEstado.Limpiar: .tmp y copia, para que el lector no vea un fichero a medias.</summary>
    Private Sub Escribir(nombre As String, contenido As String)
        Dim ruta As String = Path.Combine(_dirEstado, nombre)
        Dim tmp As String = ruta & "." & _pid.ToString(CultureInfo.InvariantCulture) & ".tmp"
        File.WriteAllText(tmp, contenido, New UTF8Encoding(False))
        File.Copy(tmp, ruta, True)
        Try : File.Delete(tmp) : Catch : End Try
    End Sub

    Private Shared Function Json(s As String) As String
        Dim sb As New StringBuilder("""")
        For Each c As Char In If(s, "")
            Select Case c
                Case """"c : sb.Append("\""")
                Case "\"c : sb.Append("\\")
                Case ControlChars.Cr : sb.Append("\r")
                Case ControlChars.Lf : sb.Append("\n")
                Case ControlChars.Tab : sb.Append("\t")
                Case Else
                    If AscW(c) < 32 Then sb.Append("\u").Append(AscW(c).ToString("x4", CultureInfo.InvariantCulture)) Else sb.Append(c)
            End Select
        Next
        Return sb.Append("""").ToString()
    End Function

#Region "Directorio de JalnoVio fuera de Windows"

    ''' <summary>
    ''' En Windows la ruta fija es absoluta y vale tal cual. Fuera de Windows es relativa: se resuelve
    ''' contra el directorio de trabajo del proceso padre (JalnoVio, que lanza el exe directamente),
    ''' leído en /proc/&lt;ppid&gt;/cwd; si no se puede, contra el directorio actual.
    ''' </summary>
    Private Shared Function RutaComoJalnoVio(rutaFija As String) As String
        If Path.IsPathRooted(rutaFija) Then Return rutaFija
        Return Path.Combine(If(DirectorioPadre(), Environment.CurrentDirectory), rutaFija)
    End Function

    Private Shared Function DirectorioPadre() As String
        Try
            ' /proc/self/stat: "pid (nombre) estado ppid ..."; el nombre puede llevar espacios.
            Dim stat As String = File.ReadAllText("/proc/self/stat")
            Dim campos = stat.Substring(stat.LastIndexOf(")"c) + 1).Trim().Split(" "c)
            Dim ppid As Integer = Integer.Parse(campos(1), CultureInfo.InvariantCulture)
            Dim buf(4095) As Byte
            Dim n As Long = readlink("/proc/" & ppid.ToString(CultureInfo.InvariantCulture) & "/cwd", buf, New IntPtr(buf.Length)).ToInt64()
            If n <= 0 Then Return Nothing
            Dim dir As String = Encoding.UTF8.GetString(buf, 0, CInt(n))
            Return If(Directory.Exists(dir), dir, Nothing)
        Catch
            Return Nothing
        End Try
    End Function

    <DllImport("libc", SetLastError:=True)>
    Private Shared Function readlink(ruta As String, buf As Byte(), tam As IntPtr) As IntPtr
    End Function

#End Region

End Class
