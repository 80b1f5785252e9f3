' Reads and resets a JSON status snapshot on disk that another process updates during an MFA
' number-matching flow. Leer parses the file with regular expressions into a Snapshot, and falls
' back to idle defaults when the file is missing, empty or unreadable. Limpiar overwrites the file
' with a minimal idle document. The module keeps no state between calls: every Leer reads the file
' again, so callers poll it. ExtraerString and ParseUtc turn raw regex matches into field values.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Lee el snapshot <c>C:\Solvirel_dodom\lornerel_robot\estado\mfa.json</c> que actualiza
''' el <b>LorneRelRobot</b> durante el flujo MFA (number matching).
''' <c>Limpiar</c> lo reescribe en estado idle (escritura .tmp + File.Copy).
''' </summary>
Public Module LorneRel_MfaEstado

    ''' <summary>
    ''' Ruta absoluta del directorio de estado.
    ''' </summary>
    Public Const DirEstado As String = "C:\Solvirel_dodom\lornerel_robot\estado"

    Public Const NombreFichero As String = "mfa.json"

    Public ReadOnly Property RutaFichero As String
        Get
            Return Path.Combine(DirEstado, NombreFichero)
        End Get
    End Property

    ''' <summary>Snapshot leído del disco (o "idle" si no existe).</summary>
    Public NotInheritable Class Snapshot
        ''' <summary>
        ''' These defaults mirror the idle document, so a fresh instance is exactly what Leer
        ''' returns when nothing can be read.
        ''' </summary>
        Public Property Estado As String = "idle"        ' idle | pending | ok | timeout | error
        Public Property Tipo As String = "number_matching"
        Public Property Numero As String = ""
        ''' <summary>
        ''' Stays 0 when the key is missing or not an integer, because Leer fills it through
        ''' Integer.TryParse, which writes 0 on failure.
        ''' </summary>
        Public Property AuthId As Integer
        Public Property TimestampUtc As DateTimeOffset?
        Public Property ExpiresUtc As DateTimeOffset?
        Public Property Mensaje As String = ""

        ''' <summary>
        ''' The four Es* checks compare Estado ignoring case, so "Pending" also counts as pending;
        ''' any other value leaves all four false.
        ''' </summary>
        Public ReadOnly Property EsPending As Boolean
            Get
                Return String.Equals(Estado, "pending", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property EsTimeout As Boolean
            Get
                Return String.Equals(Estado, "timeout", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property EsOk As Boolean
            Get
                Return String.Equals(Estado, "ok", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property EsError As Boolean
            Get
                Return String.Equals(Estado, "error", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' Rounds the time left down to whole seconds and clamps it at zero. An expiry 90.7 s ahead
        ''' gives 90, and an expiry already passed gives 0. A missing expiry also gives 0.
        ''' </summary>
        Public Function SegundosRestantes() As Integer
            If Not ExpiresUtc Is Nothing Then
                Dim s = CInt(Math.Floor((ExpiresUtc.Value - DateTimeOffset.UtcNow).TotalSeconds))
                If s < 0 Then Return 0
                Return s
            End If
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' Lee el JSON <b>manualmente con regex</b>, sin dependencia de un parser JSON.
    ''' </summary>
    Public Function Leer() As Snapshot
        Dim r As New Snapshot()
        Try
            Dim ruta = RutaFichero
            ' A missing file is not an error here; the caller just sees the idle defaults.
            If Not File.Exists(ruta) Then Return r
            Dim contenido As String
            contenido = File.ReadAllText(ruta, Encoding.UTF8)
            If String.IsNullOrWhiteSpace(contenido) Then Return r

            ' Each key matches in camelCase or PascalCase. A missing key keeps the default given
            ' here, while an explicit null yields an empty string.
            r.Estado = ExtraerString(contenido, "estado", "Estado", "idle")
            r.Tipo = ExtraerString(contenido, "tipo", "Tipo", "number_matching")
            r.Numero = ExtraerString(contenido, "numero", "Numero", "")
            r.Mensaje = ExtraerString(contenido, "mensaje", "Mensaje", "")
            Dim n = ExtraerString(contenido, "authId", "AuthId", "0")
            Integer.TryParse(n, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, r.AuthId)
            ' Timestamps that are absent, null or unparseable end up as Nothing through ParseUtc.
            r.TimestampUtc = ParseUtc(ExtraerString(contenido, "timestampUtc", "TimestampUtc", ""))
            r.ExpiresUtc = ParseUtc(ExtraerString(contenido, "expiresUtc", "ExpiresUtc", ""))
        Catch
            ' Si el snapshot está corrupto/lectura en curso, el siguiente tick lo relee.
        End Try
        ' If an exception stops parsing midway, fields assigned before it keep their values and
        ' the rest keep their defaults.
        Return r
    End Function

    ' --- Helpers regex ---
    Private Function ExtraerString(ByVal json As String, ByVal camel As String, ByVal pascal As String, ByVal defecto As String) As String
        ' "camelCase": "valor"   o   "PascalCase": "valor"   o número sin comillas
        Dim m As Match = Regex.Match(json, """(?:" & camel & "|" & pascal & ")""\s*:\s*""([^""]*)""", RegexOptions.IgnoreCase)
        ' Three shapes are tried in order: a quoted string, then a bare integer that may be
        ' negative, then null. For example, "authId": 42 returns "42" and "numero": null returns
        ' an empty string.
        If m.Success Then Return m.Groups(1).Value
        ' Número sin comillas
        m = Regex.Match(json, """(?:" & camel & "|" & pascal & ")""\s*:\s*(-?\d+)", RegexOptions.IgnoreCase)
        If m.Success Then Return m.Groups(1).Value
        ' null explícito
        m = Regex.Match(json, """(?:" & camel & "|" & pascal & ")""\s*:\s*null", RegexOptions.IgnoreCase)
        If m.Success Then Return ""
        Return defecto
    End Function

    Private Function ParseUtc(ByVal s As String) As DateTimeOffset?
        If String.IsNullOrWhiteSpace(s) Then Return Nothing
        Dim dto As DateTimeOffset
        ' RoundtripKind keeps the offset carried by ISO 8601 text, such as the "o" format that
        ' Limpiar writes.
        If DateTimeOffset.TryParse(s, Globalization.CultureInfo.InvariantCulture,
                                   Globalization.DateTimeStyles.RoundtripKind, dto) Then
            Return dto
        End If
        Return Nothing
    End Function

    ''' <summary>Reescribe el snapshot en estado idle.</summary>
    Public Sub Limpiar()
        Try
            If Not Directory.Exists(DirEstado) Then Directory.CreateDirectory(DirEstado)
            ' Only estado, tipo and timestampUtc are written; Leer then fills every other field
            ' from its Snapshot defaults.
            Dim estadoIdle As String = "{" & vbCrLf & _
                                       "  ""estado"": ""idle""," & vbCrLf & _
                                       "  ""tipo"": ""number_matching""," & vbCrLf & _
                                       "  ""timestampUtc"": """ & DateTimeOffset.UtcNow.ToString("o", Globalization.CultureInfo.InvariantCulture) & """" & vbCrLf & _
                                       "}"
            Dim tmp As String = RutaFichero & ".tmp"
            ' The whole document goes to a side file first and is then copied over the target. The
            ' target is therefore replaced from complete content rather than written piece by
            ' piece while a reader polls it. The encoding is UTF-8 without a BOM.
            File.WriteAllText(tmp, estadoIdle, New UTF8Encoding(False))
            File.Copy(tmp, RutaFichero, True)
            ' A leftover .tmp does no harm, because the next call overwrites it.
            Try : File.Delete(tmp) : Catch : End Try
        Catch
            ' Tolerante a errores de I/O.
        End Try
    End Sub

End Module
