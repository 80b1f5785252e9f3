' Pulls a report code, a report date and a laboratory out of a PDF inspection report, first from
' the file name and then from the text of its first pages, and can copy those values into a form's
' text box, date picker and combo box. Analizar drives the flow: ExtraerCodigoYFechaDesdeNombre
' seeds code and date, LeerTextoPdf supplies the text, and NormalizarParaBusqueda makes an
' uppercase, accent-folded copy for matching. The text extractors overwrite name-derived values
' when they succeed. The learned-pattern pass runs after them, followed by an END-type fallback.
' The laboratory table and the month-name dictionary are shared read-only state, built once when
' the type is first used.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports iTextSharp.text.pdf.parser

''' <summary>
''' Lectura de informes PDF (campaña END): código, fecha y laboratorio.
''' </summary>
Public NotInheritable Class PorcentajeEndInformePdfScan

    ''' <summary>
    ''' One laboratory entry: the Id and Nombre reported when any of its Keys is found as a
    ''' substring of the normalized PDF text.
    ''' </summary>
    Private Structure LabClave
        Public Id As Integer
        Public Nombre As String
        ''' <summary>
        ''' Short names are padded with spaces or followed by punctuation or a line feed so that
        ''' they match only as standalone words and not inside longer words.
        ''' </summary>
        Public Keys As String()
    End Structure

    ''' <summary>
    ''' Array order does not decide the winner, because DetectarLaboratorio keeps the longest
    ''' matching key. Order matters only on equal-length ties, where the entry listed first is kept.
    ''' </summary>
    Private Shared ReadOnly LaboratoriosPdf As LabClave() = {
        New LabClave With {.Id = 12, .Nombre = "BUREAU VERITAS PORTUGAL", .Keys = {"BUREAU VERITAS PORTUGAL", "BUREAU VERITAS", "BV PORTUGAL"}},
        New LabClave With {.Id = 11, .Nombre = "TÜV AUSTRIA IBERIA", .Keys = {"TUV AUSTRIA IBERIA - INSPECTION", "TUV AUSTRIA IBERIA", "TUV AUSTRIA", "TUV IBERIA", "AUSTRIA IBERIA - INSPECTION"}},
        New LabClave With {.Id = 14, .Nombre = "QUALEND", .Keys = {"QUALEND"}},
        New LabClave With {.Id = 8, .Nombre = "OCA GLOBAL", .Keys = {"OCA GLOBAL", "OCA IBERICA", "OCA INSPECCION", "OCA INSPECCÃO"}},
        New LabClave With {.Id = 5, .Nombre = "APAVE (EUROCONTROL)", .Keys = {"APAVE", "EUROCONTROL"}},
        New LabClave With {.Id = 2, .Nombre = "CUALICONTROL", .Keys = {"CUALICONTROL"}},
        New LabClave With {.Id = 7, .Nombre = "END TECNOLOGIA", .Keys = {"END TECNOLOGIA", "END TECNOLOGÍA"}},
        New LabClave With {.Id = 4, .Nombre = "EQS KIWA", .Keys = {"EQS KIWA", "KIWA"}},
        New LabClave With {.Id = 3, .Nombre = "ISQ", .Keys = {" ISQ ", "ISQ,", "ISQ.", "ISQ" & vbLf}},
        New LabClave With {.Id = 6, .Nombre = "SCI", .Keys = {" SCI ", "SCI INSPECC", "SCI PORTUGAL"}},
        New LabClave With {.Id = 1, .Nombre = "SGS", .Keys = {" SGS ", "SGS PORTUGAL"}},
        New LabClave With {.Id = 10, .Nombre = "SOLVIREL", .Keys = {"LABORATORIO SOLVIREL", "LABORATÓRIO SOLVIREL", "SOLVIREL INSPECC", "SOLVIREL END"}}
    }

    ''' <summary>
    ''' Built once by ConstruirMapaMeses with case-insensitive keys; ResolverMes is its only reader.
    ''' </summary>
    Private Shared ReadOnly MesesPorNombre As Dictionary(Of String, Integer) = ConstruirMapaMeses()

    ''' <summary>
    ''' Resultado combinado de patrones en nombre de fichero y texto del PDF.
    ''' </summary>
    Public NotInheritable Class Resultado
        Public Property CodInforme As String = ""
        Public Property FechaInforme As Date?
        Public Property IdLaboratorio As Integer
        Public Property NombreLaboratorio As String = ""
        ''' <summary>
        ''' The Desde flags record where each value came from; Analizar keeps at most one source
        ''' flag true per field, and text wins over the file name.
        ''' </summary>
        Public Property CodDesdeNombre As Boolean
        Public Property FechaDesdeNombre As Boolean
        Public Property CodDesdeTexto As Boolean
        Public Property FechaDesdeTexto As Boolean
        Public Property LaboratorioDesdeTexto As Boolean

        ''' <summary>Tipo END propuesto por aprendizaje o por prefijo del código.</summary>
        Public Property IdEnd As Integer
        Public Property CodEnd As String = ""

        ''' <summary>
        ''' Shown as a percentage by ResumenDeteccion only when greater than zero.
        ''' </summary>
        Public Property ConfianzaAprendizaje As Byte

        Public Function TieneDatos() As Boolean
            ' NombreLaboratorio and CodEnd are not checked; a result counts as having data only
            ' through the code, date, laboratory id or END id.
            Return CodInforme <> "" OrElse FechaInforme.HasValue OrElse IdLaboratorio > 0 OrElse IdEnd > 0
        End Function

        ''' <summary>
        ''' Builds one line per detected field, adding the source in parentheses, with text taking
        ''' precedence over the file name. The final Trim drops the trailing newline, and an empty
        ''' Resultado yields "".
        ''' </summary>
        Public Function ResumenDeteccion() As String
            Dim sb As New System.Text.StringBuilder()
            If CodInforme <> "" Then
                sb.AppendLine("Informe: " & CodInforme &
                              If(CodDesdeTexto, " (texto PDF)", If(CodDesdeNombre, " (nombre fichero)", "")))
            End If
            ' The END line needs both the id and its code; an id with an empty code is not shown.
            If IdEnd > 0 AndAlso CodEnd <> "" Then
                sb.AppendLine("Tipo END: " & CodEnd & " (id " & IdEnd.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
            End If
            If FechaInforme.HasValue Then
                sb.AppendLine("Fecha: " & FechaInforme.Value.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) &
                              If(FechaDesdeTexto, " (texto PDF)", If(FechaDesdeNombre, " (nombre fichero)", "")))
            End If
            If IdLaboratorio > 0 Then
                sb.AppendLine("Laboratorio: " & NombreLaboratorio & " (id " & IdLaboratorio.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")" &
                              If(ConfianzaAprendizaje > 0, " · confianza " & ConfianzaAprendizaje.ToString(System.Globalization.CultureInfo.InvariantCulture) & "%", ""))
            End If
            Return sb.ToString().Trim()
        End Function
    End Class

    ''' <summary>
    ''' Returns "" when the dialog is cancelled, so callers test for an empty string rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function SeleccionarRutaPdf(Optional owner As System.Windows.Forms.Form = Nothing) As String
        Using ofd As New OpenFileDialog()
            ofd.Filter = "PDF (*.pdf)|*.pdf"
            ofd.Title = "Seleccionar informe PDF"
            If ofd.ShowDialog(owner) <> DialogResult.OK Then Return ""
            Return ofd.FileName.Trim()
        End Using
    End Function

    ''' <summary>
    ''' Analiza nombre de fichero y texto del PDF y aplica los patrones aprendidos.
    ''' </summary>
    Public Shared Function Analizar(rutaPdf As String,
                                    Optional funciones As Funciones = Nothing,
                                    Optional idAsunto As Integer = 0,
                                    Optional idEnd As Integer = 0) As Resultado
        ' Steps run in a fixed order: file name, then PDF text overriding the name, then learned
        ' patterns, then END-type inference. Reordering them would change which source wins.
        Dim res As New Resultado()

        If String.IsNullOrWhiteSpace(rutaPdf) OrElse Not File.Exists(rutaPdf) Then
            ' A missing or blank path returns an empty Resultado, for which TieneDatos is False.
            Return res
        End If

        Dim codFromName As String = ""
        Dim fechaFromName As String = ""
        ExtraerCodigoYFechaDesdeNombre(Path.GetFileName(rutaPdf), codFromName, fechaFromName)

        If codFromName <> "" Then
            res.CodInforme = codFromName
            res.CodDesdeNombre = True
        End If

        If fechaFromName <> "" Then
            Dim dtName As Date
            ' fechaFromName is always a yyyy-MM-dd string or "", so an invariant-culture parse
            ' reads it reliably.
            If Date.TryParse(fechaFromName, CultureInfo.InvariantCulture, DateTimeStyles.None, dtName) Then
                res.FechaInforme = dtName.Date
                res.FechaDesdeNombre = True
            End If
        End If

        ' Only the first two pages are read; report headers are expected there, and later pages
        ' are never searched.
        Dim texto As String = LeerTextoPdf(rutaPdf, 2)
        ' An unreadable or text-less PDF returns the name-only result at this point, so the
        ' learned patterns and the END-type inference are skipped.
        If texto = "" Then Return res

        Dim upper As String = NormalizarParaBusqueda(texto)

        Dim labDet = DetectarLaboratorio(upper)
        If labDet.Item1 > 0 Then
            res.IdLaboratorio = labDet.Item1
            res.NombreLaboratorio = labDet.Item2
            res.LaboratorioDesdeTexto = True
        End If

        Dim codDesdeTexto As String = ExtraerCodInformeDesdeTexto(texto, upper)
        If codDesdeTexto <> "" Then
            res.CodInforme = codDesdeTexto
            res.CodDesdeTexto = True
            ' Clearing the name flag keeps ResumenDeteccion from reporting two sources for one
            ' value.
            res.CodDesdeNombre = False
        End If

        Dim fechaDesdeTexto As Date? = ExtraerFechaDesdeTexto(texto, upper)
        If fechaDesdeTexto.HasValue Then
            res.FechaInforme = fechaDesdeTexto
            res.FechaDesdeTexto = True
            res.FechaDesdeNombre = False
        End If

        ' Receives the raw text, the normalized text and the partly filled result after all
        ' built-in detection, together with the caller's subject and END ids.
        PorcentajeEndInformePdfAprendizaje.AplicarPatrones(funciones, texto, upper, res, idAsunto, idEnd)

        ' The fallback applies only when no END type has been set yet. It first tries the report
        ' code's prefix and then the idEnd passed by the caller.
        If res.IdEnd <= 0 Then
            Dim inferido = PorcentajeEndInformePdfAprendizaje.InferirTipoEndDesdeCodigo(res.CodInforme)
            If inferido.Item1 > 0 Then
                res.IdEnd = inferido.Item1
                res.CodEnd = inferido.Item2
            ElseIf idEnd > 0 Then
                res.IdEnd = idEnd
                res.CodEnd = PorcentajeEndInformePdfAprendizaje.CodEndPorId(idEnd)
            End If
        End If

        Return res
    End Function

    ''' <summary>
    ''' Fills a new-report form without overwriting user input. Each control is optional, and a
    ''' Nothing meta does nothing.
    ''' </summary>
    Public Shared Sub AplicarSugerenciasNuevoInforme(meta As Resultado,
                                                     txtCod As TextBox,
                                                     dtpInf As DateTimePicker,
                                                     cboLab As ComboBox)
        If meta Is Nothing Then Return

        If txtCod IsNot Nothing AndAlso meta.CodInforme <> "" Then
            Dim actual As String = If(txtCod.Text, "").Trim()
            ' The code box is replaced only when it is empty or still starts with "INF-"
            ' (case-insensitive); any other typed code is kept.
            If actual = "" OrElse actual.StartsWith("INF-", StringComparison.OrdinalIgnoreCase) Then
                txtCod.Text = meta.CodInforme
            End If
        End If

        If dtpInf IsNot Nothing AndAlso meta.FechaInforme.HasValue Then
            ' AndAlso binds tighter than OrElse. A date from the PDF text is always applied, while
            ' a file-name date is applied only if the picker still shows today. For example, a
            ' name date of 2024-03-15 leaves a picker set to 2024-02-01 unchanged.
            If meta.FechaDesdeTexto OrElse meta.FechaDesdeNombre AndAlso dtpInf.Value.Date = Date.Today Then
                dtpInf.Value = meta.FechaInforme.Value
            End If
        End If

        If cboLab IsNot Nothing AndAlso meta.IdLaboratorio > 0 Then
            Try
                ' Setting SelectedValue can throw, for example when the combo box is not
                ' data-bound. The error is swallowed, and the selection stays as it was.
                cboLab.SelectedValue = meta.IdLaboratorio
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Concatenates the text of pages 1 to maxPaginas, one AppendLine per page.
    ''' </summary>
    Public Shared Function LeerTextoPdf(rutaPdf As String, maxPaginas As Integer) As String
        If String.IsNullOrWhiteSpace(rutaPdf) OrElse Not File.Exists(rutaPdf) Then Return ""
        Dim sb As New StringBuilder()
        Dim lector As iTextSharp.text.pdf.PdfReader = Nothing
        Try
            lector = New iTextSharp.text.pdf.PdfReader(rutaPdf)
            ' Clamped to the range 1 to NumberOfPages. maxPaginas 0 reads one page, and maxPaginas
            ' 2 on a one-page file reads one page.
            Dim paginas As Integer = Math.Min(Math.Max(1, maxPaginas), lector.NumberOfPages)
            For p As Integer = 1 To paginas
                sb.AppendLine(PdfTextExtractor.GetTextFromPage(lector, p))
            Next
        Catch
            ' Any failure while opening or extracting returns "", discarding pages already read;
            ' Finally still closes the reader.
            Return ""
        Finally
            If lector IsNot Nothing Then lector.Close()
        End Try
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Splits a file name into report code and date. Four date shapes are tried in order, and the
    ''' first one that parses wins. The date comes back as a yyyy-MM-dd string, or "" when none is
    ''' found.
    ''' </summary>
    Public Shared Sub ExtraerCodigoYFechaDesdeNombre(nombreFile As String,
                                                      ByRef codEndInforme As String,
                                                      ByRef fInforme As String)
        codEndInforme = ""
        fInforme = ""
        If String.IsNullOrWhiteSpace(nombreFile) Then Return
        Dim nombre As String = nombreFile.Trim()
        Dim pos As Integer = nombre.IndexOf(" "c)
        ' Only the part before the first space is used, so "ABC-UT-1-20240315 rev2.pdf" is read as
        ' "ABC-UT-1-20240315".
        If pos > 0 Then nombre = nombre.Substring(0, pos)
        If nombre.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then
            nombre = nombre.Substring(0, nombre.Length - 4)
        End If
        nombre = nombre.Trim()
        If nombre.Length = 0 Then Return

        Dim partes As String() = nombre.Split("-"c)

        If partes.Length >= 2 Then
            Dim ultima As String = partes(partes.Length - 1).Trim()
            ' Example: "ABC-UT-123-01-20240315" gives the date 2024-03-15 and the code
            ' "ABC-UT-123-01".
            If ultima.Length = 8 Then
                Dim dtFecha As Date
                If Date.TryParseExact(ultima, "yyyyMMdd",
                                      CultureInfo.InvariantCulture,
                                      DateTimeStyles.None, dtFecha) Then
                    fInforme = dtFecha.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                    codEndInforme = String.Join("-", partes, 0, partes.Length - 1)
                    Return
                End If
            End If
        End If

        ' Example: "ABC-123-2024-03-15" splits into five parts; the last three form 2024-03-15,
        ' and the code is "ABC-123".
        If partes.Length >= 4 Then
            Dim candidata As String = partes(partes.Length - 3) & "-" &
                                      partes(partes.Length - 2) & "-" &
                                      partes(partes.Length - 1)
            Dim dtFecha2 As Date
            If Date.TryParseExact(candidata, "yyyy-MM-dd",
                                  CultureInfo.InvariantCulture,
                                  DateTimeStyles.None, dtFecha2) Then
                fInforme = dtFecha2.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                codEndInforme = String.Join("-", partes, 0, partes.Length - 3)
                Return
            End If
        End If

        ' Handles an eight-digit date glued to the code: "ABC1232024031" plus a final "5" is not
        ' special, but "ABC12320240315" gives the code "ABC123" and the date 2024-03-15.
        Dim merge8 = Regex.Match(nombre, "(\d{8})$")
        If merge8.Success Then
            Dim dtM8 As Date
            If Date.TryParseExact(merge8.Groups(1).Value, "yyyyMMdd",
                                  CultureInfo.InvariantCulture,
                                  DateTimeStyles.None, dtM8) Then
                fInforme = dtM8.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                codEndInforme = nombre.Substring(0, nombre.Length - 8).TrimEnd("-"c, " "c)
                Return
            End If
        End If

        ' Reached when fewer than four dash parts exist, for example "X2024-03-15", which gives
        ' the code "X". A bare "2024-03-15" gives an empty code.
        Dim iso = Regex.Match(nombre, "(\d{4}-\d{2}-\d{2})$")
        If iso.Success Then
            Dim dtIso As Date
            If Date.TryParseExact(iso.Groups(1).Value, "yyyy-MM-dd",
                                  CultureInfo.InvariantCulture,
                                  DateTimeStyles.None, dtIso) Then
                fInforme = dtIso.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                codEndInforme = nombre.Substring(0, nombre.Length - iso.Groups(1).Value.Length).
                    TrimEnd("-"c, " "c)
                Return
            End If
        End If

        ' No date was found. The last dash segment is still dropped, so "ABC-123-01" becomes
        ' "ABC-123", and a name without dashes is kept whole.
        If partes.Length >= 2 Then
            codEndInforme = String.Join("-", partes, 0, partes.Length - 1)
        Else
            codEndInforme = nombre
        End If
    End Sub

    ''' <summary>
    ''' Maps Spanish, Portuguese and English month names and abbreviations to month numbers.
    ''' </summary>
    Private Shared Function ConstruirMapaMeses() As Dictionary(Of String, Integer)
        Dim dic As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim aliases As (String, Integer)() = {
            ("ENERO", 1), ("FEBRERO", 2), ("MARZO", 3), ("ABRIL", 4),
            ("MAYO", 5), ("JUNIO", 6), ("JULIO", 7), ("AGOSTO", 8),
            ("SEPTIEMBRE", 9), ("SETIEMBRE", 9), ("OCTUBRE", 10),
            ("NOVIEMBRE", 11), ("DICIEMBRE", 12),
            ("JANEIRO", 1), ("FEVEREIRO", 2), ("MARCO", 3), ("MARÇO", 3),
            ("ABRIL", 4), ("MAIO", 5), ("JUNHO", 6), ("JULHO", 7), ("AGOSTO", 8),
            ("SETEMBRO", 9), ("OUTUBRO", 10), ("NOVEMBRO", 11), ("DEZEMBRO", 12),
            ("JANUARY", 1), ("FEBRUARY", 2), ("MARCH", 3), ("APRIL", 4),
            ("MAY", 5), ("JUNE", 6), ("JULY", 7), ("AUGUST", 8),
            ("SEPTEMBER", 9), ("OCTOBER", 10), ("NOVEMBER", 11), ("DECEMBER", 12),
            ("ENE", 1), ("FEB", 2), ("MAR", 3), ("ABR", 4), ("MAY", 5), ("JUN", 6),
            ("JUL", 7), ("AGO", 8), ("SEP", 9), ("SEPT", 9), ("OCT", 10),
            ("NOV", 11), ("DIC", 12),
            ("JAN", 1), ("APR", 4), ("AUG", 8), ("DEC", 12)
        }
        For Each t In aliases
            ' Some names repeat across languages (ABRIL, AGOSTO, MAY), so only the first
            ' occurrence is added to avoid a duplicate-key exception.
            If Not dic.ContainsKey(t.Item1) Then dic.Add(t.Item1, t.Item2)
        Next
        Return dic
    End Function

    ''' <summary>
    ''' Tries the patterns from most specific to most generic against the normalized text. Only the
    ''' first match of each pattern is considered, and the first candidate that passes
    ''' EsCodInformePlausible is returned.
    ''' </summary>
    Private Shared Function ExtraerCodInformeDesdeTexto(texto As String, upper As String) As String
        If String.IsNullOrWhiteSpace(texto) Then Return ""

        Dim patrones As String() = {
            "\b(SELRIRA-[A-Z]{2}-[A-Z0-9]+-\d{2})\b",
            "\b([A-Z]{2,8}-[A-Z]{2,6}-[A-Z0-9]{3,15}-\d{2,4})\b",
            "(?:INFORME|REPORT|CERTIFICADO|CERTIFICATE|N[ºO°]\s*INFORME)[\s\w]{0,12}?[:#\.\-]?\s*(?=[A-Z0-9\-\./]*\d)([A-Z0-9][A-Z0-9\-\./]{4,45})",
            "(?:REPORT\s+NO|REPORT\s+NUMBER|N[ºO°]\s*)(?![A-Z])(?:\s*[:#\.\-])?\s*([A-Z0-9][A-Z0-9\-\./]{4,45})"
        }

        For Each pat In patrones
            Dim m = Regex.Match(upper, pat, RegexOptions.IgnoreCase)
            If m.Success Then
                ' The last group is the capture in every pattern; surrounding dots, dashes and
                ' spaces are trimmed before normalization.
                Dim cand As String = m.Groups(m.Groups.Count - 1).Value.Trim().Trim("."c, "-"c, " "c)
                cand = NormalizarCodInformeExtraido(cand)
                If EsCodInformePlausible(cand) Then Return cand
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Labeled dates win over unlabeled ones. After the labeled patterns come the first month-name
    ''' date, then the first year-first date, then the first day-first date anywhere in the raw
    ''' text, whatever that date refers to.
    ''' </summary>
    Private Shared Function ExtraerFechaDesdeTexto(texto As String, upper As String) As Date?
        If String.IsNullOrWhiteSpace(texto) Then Return Nothing

        Dim patronesLabeladosNum As String() = {
            "(?:FECHA(?:\s+DE)?\s*(?:EMISI[OÓ]N|INFORME|ENSAYO|RELAT[OÓ]RIO)?|DATE\s+OF\s+(?:ISSUE|REPORT)|ISSUE\s+DATE|REPORT\s+DATE|DATA(?:\s+DE)?\s*EMISS[AÃ]O)[\s:.\-]*(\d{1,2}\s+DE\s+[A-ZÁÉÍÓÚÀÂÃÇ]+\s+DE\s+\d{4})",
            "(?:FECHA(?:\s+DE)?\s*(?:EMISI[OÓ]N|INFORME|ENSAYO)?|DATE\s+OF\s+ISSUE|ISSUE\s+DATE|DATA(?:\s+DE)?\s*EMISS[AÃ]O)[\s:.\-]*(\d{1,2}[/\-\.]\d{1,2}[/\-\.]\d{2,4})",
            "(?:FECHA|DATE|DATA)[\s:.\-]+(\d{1,2}[/\-\.]\d{1,2}[/\-\.]\d{2,4})",
            "(?:FECHA|DATE|DATA)[\s:.\-]+(\d{4}[/\-\.]\d{2}[/\-\.]\d{2})"
        }
        ' Example: "FECHA DE EMISION: 15/03/2024" fails the first pattern, which needs "DE month
        ' DE year", and the second pattern captures "15/03/2024", parsed as 2024-03-15.
        For Each pl In patronesLabeladosNum
            Dim mLab = Regex.Match(upper, pl, RegexOptions.IgnoreCase)
            If mLab.Success Then
                Dim f = ParsearFechaFlexible(mLab.Groups(1).Value)
                ' Numeric parsing fails on "15 DE MARZO DE 2024", so the month-name parser handles
                ' the first pattern's capture.
                If Not f.HasValue Then f = ParsearFechaMesNombre(mLab.Groups(1).Value)
                If f.HasValue Then Return f
            End If
        Next

        Dim labeladaMes = ExtraerPrimeraFechaMesNombre(texto)
        If labeladaMes.HasValue Then Return labeladaMes

        Dim mIso = Regex.Match(texto, "\b(\d{4}[/\-\.]\d{2}[/\-\.]\d{2})\b")
        If mIso.Success Then
            Dim fIso = ParsearFechaFlexible(mIso.Groups(1).Value)
            If fIso.HasValue Then Return fIso
        End If

        Dim mEuro = Regex.Match(texto, "\b(\d{1,2}[/\-\.]\d{1,2}[/\-\.]\d{4})\b")
        If mEuro.Success Then
            Dim fEuro = ParsearFechaFlexible(mEuro.Groups(1).Value)
            If fEuro.HasValue Then Return fEuro
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Takes only the first match of each shape. If that match has an unknown word, for example "12
    ''' piezas 2024", the shape gives up even when a real date appears later in the text.
    ''' </summary>
    Private Shared Function ExtraerPrimeraFechaMesNombre(texto As String) As Date?
        If String.IsNullOrWhiteSpace(texto) Then Return Nothing
        Dim patrones As String() = {
            "(\d{1,2})\s+de\s+([A-Za-záéíóúàâãçÁÉÍÓÚÀÂÃÇ]+)\s+de\s+(\d{4})",
            "(\d{1,2})\s+([A-Za-záéíóúàâãçÁÉÍÓÚÀÂÃÇ]+)\s+(\d{4})",
            "([A-Za-záéíóúàâãçÁÉÍÓÚÀÂÃÇ]+)\s+(\d{1,2}),?\s+(\d{4})"
        }
        For Each pat In patrones
            Dim m = Regex.Match(texto, pat, RegexOptions.IgnoreCase)
            If m.Success Then
                Dim f = ParsearFechaMesNombre(m.Value)
                If f.HasValue Then Return f
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Re-parses the token with three shapes: day "de" month "de" year, day month year, and month
    ''' day year. A shape that fails falls through to the next.
    ''' </summary>
    Private Shared Function ParsearFechaMesNombre(token As String) As Date?
        Dim limpio As String = If(token, "").Trim()
        If limpio = "" Then Return Nothing

        Dim m1 = Regex.Match(limpio, "(\d{1,2})\s+de\s+([A-Za-záéíóúàâãçÁÉÍÓÚÀÂÃÇ]+)\s+de\s+(\d{4})", RegexOptions.IgnoreCase)
        If m1.Success Then
            Dim d = Integer.Parse(m1.Groups(1).Value, CultureInfo.InvariantCulture)
            Dim mes = ResolverMes(m1.Groups(2).Value)
            Dim y = Integer.Parse(m1.Groups(3).Value, CultureInfo.InvariantCulture)
            ' The 1–31 check is coarse. A date such as 31 de febrero makes New Date throw; the
            ' exception is caught, and the next shape is tried.
            If mes > 0 AndAlso d >= 1 AndAlso d <= 31 Then
                Try
                    Return New Date?(New Date(y, mes, d))
                Catch
                End Try
            End If
        End If

        Dim m2 = Regex.Match(limpio, "(\d{1,2})\s+([A-Za-záéíóúàâãçÁÉÍÓÚÀÂÃÇ]+)\s+(\d{4})", RegexOptions.IgnoreCase)
        If m2.Success Then
            Dim d = Integer.Parse(m2.Groups(1).Value, CultureInfo.InvariantCulture)
            Dim mes = ResolverMes(m2.Groups(2).Value)
            Dim y = Integer.Parse(m2.Groups(3).Value, CultureInfo.InvariantCulture)
            If mes > 0 AndAlso d >= 1 AndAlso d <= 31 Then
                Try
                    Return New Date?(New Date(y, mes, d))
                Catch
                End Try
            End If
        End If

        Dim m3 = Regex.Match(limpio, "([A-Za-záéíóúàâãçÁÉÍÓÚÀÂÃÇ]+)\s+(\d{1,2}),?\s+(\d{4})", RegexOptions.IgnoreCase)
        If m3.Success Then
            Dim mes = ResolverMes(m3.Groups(1).Value)
            Dim d = Integer.Parse(m3.Groups(2).Value, CultureInfo.InvariantCulture)
            Dim y = Integer.Parse(m3.Groups(3).Value, CultureInfo.InvariantCulture)
            If mes > 0 AndAlso d >= 1 AndAlso d <= 31 Then
                Try
                    Return New Date?(New Date(y, mes, d))
                Catch
                End Try
            End If
        End If

        Return Nothing
    End Function

    Private Shared Function ResolverMes(nombreMes As String) As Integer
        ' The key is uppercased and accent-folded before lookup, and any unknown name returns 0,
        ' which callers treat as no month.
        Dim key As String = NormalizarParaBusqueda(If(nombreMes, "").Trim())
        If key = "" Then Return 0
        Dim mes As Integer
        If MesesPorNombre.TryGetValue(key, mes) Then Return mes
        Return 0
    End Function

    ''' <summary>
    ''' Separators are unified to "/" so one set of formats covers ".", "-" and "/". Example:
    ''' "15.03.2024" becomes "15/03/2024" and matches dd/MM/yyyy.
    ''' </summary>
    Private Shared Function ParsearFechaFlexible(token As String) As Date?
        Dim limpio As String = If(token, "").Trim()
        If limpio = "" Then Return Nothing
        limpio = limpio.Replace(".", "/").Replace("-", "/")

        Dim dt As Date
        ' Day-first formats come first, so "03/04/2024" is read as 3 April 2024. The culture-based
        ' parses run only when no exact format fits.
        Dim formatos As String() = {"dd/MM/yyyy", "d/M/yyyy", "dd/MM/yy", "d/M/yy", "yyyy/MM/dd", "yyyy/M/d"}
        For Each f In formatos
            If Date.TryParseExact(limpio, f, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                Return dt.Date
            End If
        Next
        If Date.TryParse(limpio, New CultureInfo("es-ES"), DateTimeStyles.None, dt) Then
            Return dt.Date
        End If
        If Date.TryParse(limpio, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
            Return dt.Date
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Cuts everything after the first dot when that suffix is at most 12 characters of A–Z, 0–9 or
    ''' "-". "ABC-123.PDF" becomes "ABC-123", while "AB.CD.EF" is kept because its suffix contains a
    ''' dot.
    ''' </summary>
    Private Shared Function NormalizarCodInformeExtraido(cod As String) As String
        Dim c As String = If(cod, "").Trim()
        If c = "" Then Return ""
        Dim punto As Integer = c.IndexOf("."c)
        If punto > 0 AndAlso punto < c.Length - 1 Then
            Dim suf As String = c.Substring(punto + 1)
            ' The suffix test is case-sensitive, which works here because candidates come from the
            ' uppercased text.
            If suf.Length <= 12 AndAlso Regex.IsMatch(suf, "^[A-Z0-9\-]+$") Then
                c = c.Substring(0, punto)
            End If
        End If
        Return c.Trim("-"c, " "c, "."c)
    End Function

    Private Shared Function EsCodInformePlausible(cod As String) As Boolean
        If String.IsNullOrWhiteSpace(cod) Then Return False
        ' Accepts 5 to 60 characters with at least one letter, so a purely numeric "12345" is
        ' rejected.
        If cod.Length < 5 OrElse cod.Length > 60 Then Return False
        If Not Regex.IsMatch(cod, "[A-Z]", RegexOptions.IgnoreCase) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Scans every key of every laboratory and keeps the longest key found. "BUREAU VERITAS
    ''' PORTUGAL" beats a shorter key from another entry, and (0, "") means no match.
    ''' </summary>
    Private Shared Function DetectarLaboratorio(upper As String) As (Integer, String)
        Dim mejorId As Integer = 0
        Dim mejorNombre As String = ""
        Dim mejorLen As Integer = 0

        For Each lab In LaboratoriosPdf
            For Each k As String In lab.Keys
                ' Keys are normalized the same way as the text, so accented and unaccented
                ' spellings compare equally.
                Dim key As String = NormalizarParaBusqueda(k)
                If key = "" Then Continue For
                If upper.Contains(key) AndAlso key.Length > mejorLen Then
                    mejorId = lab.Id
                    mejorNombre = lab.Nombre
                    mejorLen = key.Length
                End If
            Next
        Next

        Return (mejorId, mejorNombre)
    End Function

    ''' <summary>
    ''' Exposes the same normalization to other classes so their matching agrees with this one.
    ''' </summary>
    Public Shared Function NormalizarParaBusquedaPublica(texto As String) As String
        Return NormalizarParaBusqueda(texto)
    End Function

    Public Shared Function ParsearFechaFlexiblePublica(token As String) As Date?
        Return ParsearFechaFlexible(token)
    End Function

    ''' <summary>
    ''' Uppercases with the invariant culture, then folds a fixed set of accented capitals to their
    ''' base letters. Each Replace swaps one character for one, and Nothing becomes "".
    ''' </summary>
    Private Shared Function NormalizarParaBusqueda(texto As String) As String
        If texto Is Nothing Then Return ""
        Return texto.ToUpperInvariant().
            Replace(ChrW(&HDC), "U"c).
            Replace(ChrW(&HC1), "A"c).Replace(ChrW(&HC0), "A"c).Replace(ChrW(&HC2), "A"c).Replace(ChrW(&HC3), "A"c).
            Replace(ChrW(&HC9), "E"c).Replace(ChrW(&HCA), "E"c).
            Replace(ChrW(&HCD), "I"c).
            Replace(ChrW(&HD3), "O"c).Replace(ChrW(&HD4), "O"c).
            Replace(ChrW(&HDA), "U"c).
            Replace(ChrW(&HC7), "C"c)
    End Function

End Class
