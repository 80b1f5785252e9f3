' Appends timestamped authentication diagnostic lines to a file under the local application data
' folder. A shared lock serializes the writes. Every error is swallowed, so logging cannot
' interrupt the caller.
Imports System.IO
Imports System.Text

Public Module AuthDiagnostics
    Private ReadOnly _sync As New Object()

    Public Sub LogAuth(traceId As String, level As String, message As String)
        Try
            Dim baseDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "JalnoVio")
            If Not Directory.Exists(baseDir) Then
                Directory.CreateDirectory(baseDir)
            End If

            Dim logPath = Path.Combine(baseDir, "auth.log")
            ' A blank level becomes INFO and a blank trace id becomes a dash, so level " warn "
            ' with no trace id writes "[WARN] [-]".
            Dim line = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} [{If(String.IsNullOrWhiteSpace(level), "INFO", level.Trim().ToUpperInvariant())}] [{If(String.IsNullOrWhiteSpace(traceId), "-", traceId.Trim())}] {If(message, "")}"

            SyncLock _sync
                File.AppendAllText(logPath, line & Environment.NewLine, Encoding.UTF8)
            End SyncLock
        Catch
            ' Diagnostico nunca debe romper flujo funcional.
        End Try
    End Sub
End Module
