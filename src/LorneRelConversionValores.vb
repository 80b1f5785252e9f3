' Turns raw import cell values into typed values, driven by a catalog data type and an optional
' format rule, and then into parameters suited to MySQL utf8mb4 columns.
' ResolverFormatoImportacion picks the rule: the catalog format, normalized by
' NormalizarReglaFormatoCatalogo, or NUMPAD:3 for weld-number columns. ConvertirValorSegunTipo
' parses by type and applies TRIM, UPPER, LOWER, NUMPAD or LPAD rules. ValorAlmacenableUtf8Mb4
' then maps dates, booleans and numbers to storable forms and validates any text. A module-wide
' counter records text cells dropped for bad encoding; it is reset with
' ReiniciarContadorCeldasDescartadasUtf8Mb4 at the start of a run and updated atomically.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Public Module LorneRelConversionValores


    ''' <summary>
    ''' One of the fixed patterns ConvertirAFechaInterno tries: two-digit day, abbreviated month
    ''' name and four-digit year, separated by hyphens.
    ''' </summary>
    Public Const FormatoFechaDdMmmYyyyIngles As String = "dd-MMM-yyyy"

    ''' <summary>Regla por defecto para cod_union "Weld No." normalizado a NUMPAD:3.</summary>
    Public Const FormatoNumpadCodUnionPorDefecto As String = "NUMPAD:3"

    ''' <summary>
    ''' Shared by every caller and kept until reset. It is only touched through Interlocked, so
    ''' concurrent increments are not lost.
    ''' </summary>
    Private _contadorCeldasDescartadasUtf8Mb4 As Integer

    ''' <summary>
    ''' No BOM, and invalid data throws instead of being silently replaced.
    ''' NormalizarTextoParaAlmacenUtf8Mb4 relies on this and catches the exception to drop the cell.
    ''' </summary>
    Private ReadOnly Utf8Mb4Strict As New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False, throwOnInvalidBytes:=True)

    ''' <summary>
    ''' Indica si la fila del mapeo corresponde al código de unión (campo Excel habitual: <c>Weld No.</c>).
    ''' </summary>
    Public Function EsCampoCodUnionOWeldNo(campoFichero As String, colLectura As String, colId As String) As Boolean
        ' Null arguments become empty strings. Exact header names are checked first, then the
        ' word-boundary regex. The lookarounds only exclude letters, so "No. of weld" matches but
        ' "Welding Note" does not.
        Dim cff As String = (If(campoFichero, "")).Trim()
        If String.Equals(cff, "Weld No.", StringComparison.OrdinalIgnoreCase) Then Return True
        If String.Equals(cff, "Weld_No", StringComparison.OrdinalIgnoreCase) Then Return True
        ' A header containing both "weld" and "no" as whole words, in any position, counts as the
        ' weld number.
        If Regex.IsMatch(cff, "(?<![a-z])weld(?![a-z])", RegexOptions.IgnoreCase) AndAlso
           Regex.IsMatch(cff, "(?<![a-z])no(?![a-z])", RegexOptions.IgnoreCase) Then Return True
        ' If the header does not identify it, a read column or id column named cod_union does.
        Dim cl As String = (If(colLectura, "")).Trim()
        Dim cid As String = (If(colId, "")).Trim()
        If String.Equals(cl, "cod_union", StringComparison.OrdinalIgnoreCase) Then Return True
        If String.Equals(cid, "cod_union", StringComparison.OrdinalIgnoreCase) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Normaliza la columna <c>formato</c> del catálogo: cadenas solo con dígitos <c>0</c> (patrones «declarativos»)
    ''' se traducen al relleno real NUMPAD con el mismo ancho.
    ''' </summary>
    Public Function NormalizarReglaFormatoCatalogo(formato As String) As String
        Dim f = (If(formato, "")).Trim()
        If f.Length = 0 Then Return ""
        ' Only runs of two or more zeros are translated, so "000" becomes "NUMPAD:3". A single
        ' "0", or something like "00x", passes through unchanged.
        If f.Length >= 2 AndAlso f.All(Function(ch) ch = "0"c) Then
            Return "NUMPAD:" & f.Length.ToString(CultureInfo.InvariantCulture)
        End If
        Return f
    End Function

    ''' <summary>
    ''' Resuelve la regla de normalización usada al leer celdas y al parsear CSV: catálogo (<paramref name="formato"/>)
    ''' y, si no hay regla, defecto fijo para cod_union / Weld No.
    ''' </summary>
    Public Function ResolverFormatoImportacion(campoFichero As String, colLectura As String, colId As String,
                                               formato As String) As String
        ' A catalog rule wins even for weld columns. When neither applies, Nothing is returned,
        ' which the rule consumers treat as "no rule" through their IsNullOrWhiteSpace checks.
        Dim fromCatalogo = NormalizarReglaFormatoCatalogo(formato)
        If fromCatalogo.Length > 0 Then Return fromCatalogo
        If EsCampoCodUnionOWeldNo(campoFichero, colLectura, colId) Then Return FormatoNumpadCodUnionPorDefecto
        Return Nothing
    End Function

    Public Function ParseTipoDatoCatalogo(raw As String) As LorneRelTipoDatoCampo
        ' A null, blank or unknown type name falls back to Texto, so a misspelled catalog type
        ' gets text handling.
        If String.IsNullOrWhiteSpace(raw) Then Return LorneRelTipoDatoCampo.Texto
        Dim t = raw.Trim.ToUpperInvariant
        Select Case t
            Case "FECHA", "DATE", "DATETIME", "DT" : Return LorneRelTipoDatoCampo.Fecha
            Case "ENTERO", "INT", "INTEGER", "LONG" : Return LorneRelTipoDatoCampo.Entero
            Case "DECIMAL", "NUMERIC", "DOUBLE", "FLOAT", "MONEY" : Return LorneRelTipoDatoCampo.Decimal
            Case "BOOLEANO", "BOOL", "BIT" : Return LorneRelTipoDatoCampo.Booleano
            Case Else : Return LorneRelTipoDatoCampo.Texto
        End Select
    End Function

    ''' <summary>
    ''' Rehace el valor por tipo de dato según el catálogo.
    ''' Para NUMPAD/LPAD trabaja siempre sobre texto (preserva ceros a la izquierda y padding).
    ''' </summary>
    Public Function ConvertirValorSegunTipo(valor As Object, tipo As LorneRelTipoDatoCampo, Optional formatoFecha As String = Nothing) As Object
        ' formatoFecha also serves as the format rule: a date pattern for Fecha, a ";"-separated
        ' rule chain for Texto and a padding rule for Entero. Nothing returned here becomes DBNull
        ' in ValorAlmacenableUtf8Mb4.
        If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return Nothing
        Select Case tipo
            Case LorneRelTipoDatoCampo.Texto
                Return AplicarFormatoTextoOpcional(Convert.ToString(valor, CultureInfo.InvariantCulture),
                                                   formatoFecha)
            Case LorneRelTipoDatoCampo.Fecha
                Dim dt = ConvertirAFechaInterno(valor, formatoFecha)
                If dt.HasValue Then Return dt.Value
                ' Text that cannot be read as a date is kept as text rather than lost. Blank text
                ' becomes Nothing.
                Dim ft = Convert.ToString(valor, CultureInfo.InvariantCulture)
                Return If(String.IsNullOrWhiteSpace(ft), Nothing, ft)
            Case LorneRelTipoDatoCampo.Entero
                Dim l As Long
                If TryParseEnteroLong(valor, l) Then
                    Dim prepYa As String = Nothing
                    ' Padding applies only if the rule normalizes to NUMPAD or LPAD. For example,
                    ' 7 with rule "000" becomes NUMPAD:3 and returns the String "007", so the
                    ' zeros survive. Any other rule, or none, returns the Long.
                    Dim regEnt = NormalizarReglaFormatoCatalogo(formatoFecha)
                    If TryAplicarFormatoPadding(l.ToString(CultureInfo.InvariantCulture), regEnt, prepYa,
                                                soloSiNumerico:=True) Then
                        Return prepYa
                    End If
                    Return l
                End If
                ' Non-integer input keeps its original, untrimmed string so the cell is not lost.
                Return ValorOriginalSiNoVacio(valor)
            Case LorneRelTipoDatoCampo.Decimal
                Dim d As Decimal
                ' The format rule is not used for decimals.
                If TryParseDecimalInvariant(valor, d) Then Return d
                Return ValorOriginalSiNoVacio(valor)
            Case LorneRelTipoDatoCampo.Booleano
                Dim b As Boolean
                If TryParseBoolFlexible(valor, b) Then Return b
                Return ValorOriginalSiNoVacio(valor)
            Case Else
                Return Convert.ToString(valor, CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>Deja a cero el contador de campos descartados en la corrida actual.</summary>
    Public Sub ReiniciarContadorCeldasDescartadasUtf8Mb4()
        ' Call this before each import run, or counts from earlier runs carry over.
        Interlocked.Exchange(_contadorCeldasDescartadasUtf8Mb4, 0)
    End Sub

    ''' <summary>Campos omitidos por contener UTF-16 inválido o bytes no válidos en UTF-8 / no reconstruibles.</summary>
    Public Function ContadorCeldasDescartadasUtf8Mb4() As Integer
        ' CompareExchange with 0 and 0 is an atomic read. It writes only when the value is already
        ' 0, so it never changes the counter.
        Return Interlocked.CompareExchange(_contadorCeldasDescartadasUtf8Mb4, 0, 0)
    End Function

    Private Sub IncrementarCeldasDescartadasUtf8Mb4()
        Interlocked.Increment(_contadorCeldasDescartadasUtf8Mb4)
    End Sub

    ''' <summary>
    ''' Devuelve texto seguro para guardar, o <c>Nothing</c> si la celda debe omitirse (nulo, vacía o inválida).
    ''' </summary>
    Public Function NormalizarTextoParaAlmacenUtf8Mb4(valor As String) As String
        If valor Is Nothing Then Return Nothing
        Dim t = valor.Trim
        If t.Length = 0 Then Return Nothing
        ' A NUL or a U+FFFD replacement character rejects the cell. U+FFFD means the text was
        ' already damaged by an earlier decode.
        If t.IndexOf(ChrW(0)) >= 0 OrElse t.IndexOf(ChrW(&HFFFD)) >= 0 Then
            IncrementarCeldasDescartadasUtf8Mb4()
            Return Nothing
        End If

        ' Surrogate scan: a high surrogate must be followed by a low one, and the pair is skipped
        ' in one step of 2. A lone low surrogate, or a high surrogate at the end, rejects the
        ' cell.
        Dim i = 0
        While i < t.Length
            Dim ch = t(i)
            If Char.IsHighSurrogate(ch) Then
                If i + 1 >= t.Length OrElse Not Char.IsLowSurrogate(t(i + 1)) Then
                    IncrementarCeldasDescartadasUtf8Mb4()
                    Return Nothing
                End If
                i += 2
            ElseIf Char.IsLowSurrogate(ch) Then
                IncrementarCeldasDescartadasUtf8Mb4()
                Return Nothing
            Else
                i += 1
            End If
        End While

        Try
            ' The round trip through the strict encoder is a final check. Any mismatch or
            ' exception is counted and dropped like the checks above.
            Dim bytes = Utf8Mb4Strict.GetBytes(t)
            Dim reconstituido = Utf8Mb4Strict.GetString(bytes)
            If Not String.Equals(t, reconstituido, StringComparison.Ordinal) Then
                IncrementarCeldasDescartadasUtf8Mb4()
                Return Nothing
            End If
        Catch
            IncrementarCeldasDescartadasUtf8Mb4()
            Return Nothing
        End Try

        ' The trimmed text is returned, so leading and trailing whitespace is never stored.
        Return t
    End Function

    ''' <summary>
    ''' Valor listo para parámetro MySQL tras <see cref="ConvertirValorSegunTipo"/>.
    ''' Textos no seguros pasan a <see cref="DBNull.Value"/>.
    ''' </summary>
    Public Function ValorAlmacenableUtf8Mb4(convertido As Object) As Object
        ' A Date loses its time part and is sent as a yyyy-MM-dd string, and a Boolean as "1" or
        ' "0". Integer and floating types pass through unchanged. Anything else goes through text
        ' validation, and a rejected text becomes DBNull.
        If convertido Is Nothing OrElse TypeOf convertido Is DBNull Then Return DBNull.Value
        If TypeOf convertido Is Date Then
            Return DirectCast(convertido, Date).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End If
        If TypeOf convertido Is Boolean Then
            Return If(DirectCast(convertido, Boolean), "1", "0")
        End If
        If TypeOf convertido Is Long OrElse TypeOf convertido Is Integer OrElse TypeOf convertido Is Short OrElse
           TypeOf convertido Is Byte OrElse TypeOf convertido Is SByte OrElse TypeOf convertido Is UInteger OrElse
           TypeOf convertido Is ULong OrElse TypeOf convertido Is UShort Then
            Return convertido
        End If
        If TypeOf convertido Is Decimal OrElse TypeOf convertido Is Double OrElse TypeOf convertido Is Single Then
            Return convertido
        End If

        Dim texto = NormalizarTextoParaAlmacenUtf8Mb4(Convert.ToString(convertido, CultureInfo.InvariantCulture))
        If texto Is Nothing Then Return DBNull.Value
        Return texto
    End Function

    ''' <summary>Alias explícito para columnas catálogo / tablas de desglose (TEXT utf8mb4).</summary>
    Public Function ValorParaColumnaTextoDesglose(convertido As Object) As Object
        ' Behaves exactly like ValorAlmacenableUtf8Mb4, including incrementing the discard
        ' counter.
        Return ValorAlmacenableUtf8Mb4(convertido)
    End Function

    ''' <summary>
    ''' Returns the string untrimmed; only all-blank input becomes Nothing.
    ''' </summary>
    Private Function ValorOriginalSiNoVacio(valor As Object) As Object
        Dim s = Convert.ToString(valor, CultureInfo.InvariantCulture)
        Return If(String.IsNullOrWhiteSpace(s), Nothing, s)
    End Function

    Private Function AplicarFormatoTextoOpcional(valorTexto As String, formato As String) As Object
        Dim salida = If(valorTexto, "")
        If String.IsNullOrWhiteSpace(salida) Then Return Nothing
        ' Normalization applies to the whole rule string, so "000" works but "TRIM;000" keeps its
        ' literal "000" part. Rules run left to right, so "TRIM;LPAD:5:X" on " ab " gives "XXXab".
        ' Unknown rules are ignored.
        formato = NormalizarReglaFormatoCatalogo(formato)
        If String.IsNullOrWhiteSpace(formato) Then Return salida
        Dim reglas = formato.Split(";"c)
        For Each rRaw In reglas
            Dim r = (If(rRaw, "")).Trim
            If r.Length = 0 Then Continue For
            Select Case r.ToUpperInvariant
                Case "TRIM" : salida = salida.Trim
                Case "UPPER" : salida = salida.ToUpperInvariant
                Case "LOWER" : salida = salida.ToLowerInvariant
                Case Else
                    Dim pre As String = Nothing
                    ' NUMPAD on non-numeric text fails, and the text stays as it was.
                    If TryAplicarFormatoPadding(salida, r, pre, r.ToUpperInvariant.StartsWith("NUMPAD", StringComparison.OrdinalIgnoreCase)) Then
                        salida = pre
                    End If
            End Select
        Next
        Return If(String.IsNullOrWhiteSpace(salida), Nothing, salida)
    End Function

    ''' <summary>Relleno NUMPAD/LPAD.</summary>
    Private Function TryAplicarFormatoPadding(valorTexto As String, formato As String, ByRef salida As String,
                                             soloSiNumerico As Boolean) As Boolean
        ' The input is set as the output first, so callers keep the original value when this
        ' returns False.
        salida = valorTexto
        If String.IsNullOrWhiteSpace(formato) Then Return False
        Dim partes = formato.Trim.Split(":"c)
        If partes Is Nothing OrElse partes.Length < 2 Then Return False
        Dim tipoFmt = partes(0).Trim.ToUpperInvariant
        If tipoFmt <> "NUMPAD" AndAlso tipoFmt <> "LPAD" Then Return False
        Dim anchoTemp As Integer
        ' The width must parse as a positive integer, so "NUMPAD:abc" or "NUMPAD:0" returns False.
        If Not Integer.TryParse(partes(1).Trim, NumberStyles.Integer, CultureInfo.InvariantCulture, anchoTemp) Then Return False
        If anchoTemp <= 0 Then Return False
        Dim caracterRellenoTemp As Char = "0"c
        ' An optional third part sets the fill character, using only its first character;
        ' "LPAD:5:" keeps the default '0'.
        If partes.Length >= 3 AndAlso Not String.IsNullOrEmpty(partes(2)) Then caracterRellenoTemp = partes(2)(0)
        Dim texto = (If(valorTexto, "")).Trim
        ' The numeric path keeps a minus sign outside the padding: -7 with NUMPAD:3 gives "-007",
        ' four characters long. PadLeft never truncates, so 12345 with NUMPAD:3 stays "12345".
        If soloSiNumerico OrElse tipoFmt = "NUMPAD" Then
            Dim lng As Long
            If Not Long.TryParse(texto, NumberStyles.Integer, CultureInfo.InvariantCulture, lng) Then Return False
            If lng < 0 Then
                salida = "-" & Math.Abs(lng).ToString(CultureInfo.InvariantCulture).PadLeft(anchoTemp, caracterRellenoTemp)
            Else
                salida = lng.ToString(CultureInfo.InvariantCulture).PadLeft(anchoTemp, caracterRellenoTemp)
            End If
            Return True
        End If
        ' LPAD pads the trimmed text with no numeric check.
        salida = texto.PadLeft(anchoTemp, caracterRellenoTemp)
        Return True
    End Function

    Private Function ConvertirAFechaInterno(valor As Object, formatoPersonal As String) As Date?
        ' The custom pattern is tried first, then each fixed pattern, each in invariant and then
        ' es-ES culture, and finally free parsing. The exact day-first patterns come before free
        ' invariant parsing, so slash dates resolve day-first. es-ES lets Spanish month names
        ' match the MMM and MMMM patterns.
        If TypeOf valor Is Date Then Return CType(valor, Date)
        Dim s = Convert.ToString(valor, CultureInfo.InvariantCulture).Trim
        If s.Length = 0 Then Return Nothing
        Dim dtOut As Date
        If Not String.IsNullOrWhiteSpace(formatoPersonal) Then
            If Date.TryParseExact(s, formatoPersonal.Trim, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dtOut) Then
                Return dtOut
            End If
            If Date.TryParseExact(s, formatoPersonal.Trim, CultureInfo.GetCultureInfo("es-ES"), DateTimeStyles.AllowWhiteSpaces, dtOut) Then
                Return dtOut
            End If
        End If
        Dim isos As String() = {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", FormatoFechaDdMmmYyyyIngles, "d-MMM-yyyy", "dd-MMMM-yyyy", "d-MMMM-yyyy", "yyyy-MM-dd", "yyyyMMdd", "dd/MM/yyyy", "d/MM/yyyy", "d/M/yyyy"}
        For Each f In isos
            If Date.TryParseExact(s, f, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dtOut) Then Return dtOut
            If Date.TryParseExact(s, f, CultureInfo.GetCultureInfo("es-ES"), DateTimeStyles.AllowWhiteSpaces, dtOut) Then Return dtOut
        Next
        If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dtOut) Then Return dtOut
        If Date.TryParse(s, CultureInfo.GetCultureInfo("es-ES"), DateTimeStyles.AllowWhiteSpaces, dtOut) Then Return dtOut
        Return Nothing
    End Function

    Private Function TryParseEnteroLong(valor As Object, ByRef salida As Long) As Boolean
        ' Only these four types skip parsing. A Double such as 7.0 goes through text ("7") and
        ' parses, while 7.5 fails.
        If TypeOf valor Is Long OrElse TypeOf valor Is Integer OrElse TypeOf valor Is Short OrElse TypeOf valor Is Byte Then
            salida = Convert.ToInt64(valor, CultureInfo.InvariantCulture)
            Return True
        End If
        Return Long.TryParse(Convert.ToString(valor, CultureInfo.InvariantCulture).Trim, NumberStyles.Integer,
                             CultureInfo.InvariantCulture, salida)
    End Function

    Private Function TryParseDecimalInvariant(valor As Object, ByRef salida As Decimal) As Boolean
        If TypeOf valor Is Decimal OrElse TypeOf valor Is Double OrElse TypeOf valor Is Single Then
            salida = Convert.ToDecimal(valor, CultureInfo.InvariantCulture)
            Return True
        End If
        ' Spaces are stripped, so "1 234.5" parses as 1234.5. With invariant culture a comma is
        ' read as a group separator, so "1,5" yields 15.
        Dim s = Convert.ToString(valor, CultureInfo.InvariantCulture).Trim.Replace(" ", "")
        Return Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, salida)
    End Function

    Private Function TryParseBoolFlexible(valor As Object, ByRef salida As Boolean) As Boolean
        ' Spanish and English yes/no tokens are matched case-insensitively. If no token matches,
        ' the result is False, and the caller keeps the original text.
        If TypeOf valor Is Boolean Then salida = CBool(valor) : Return True
        Dim s = Convert.ToString(valor, CultureInfo.InvariantCulture).Trim
        If s.Length = 0 Then Return False
        Select Case s.ToUpperInvariant
            Case "1", "S", "SI", "SÍ", "Y", "YES", "TRUE", "T"
                salida = True : Return True
            Case "0", "N", "NO", "FALSE", "F"
                salida = False : Return True
            Case Else
                Return Boolean.TryParse(s, salida)
        End Select
    End Function

End Module
