' Flattens a pivoted marking-detail DataTable into an all-text table and writes it to an Excel
' file. ConstruirTablaExportPivot picks the source columns that exist, in a fixed order: base
' columns first, then five columns for each visible END code. It gives each column a unique title
' and converts each cell with ValorCeldaExport. ExportarTabla writes the result through
' Formatos_Excel and returns an error message, or an empty string on success.
' ExportarTablaEnHiloSta does the same export on a separate STA thread and blocks the caller until
' it finishes.
Imports System.Globalization
Imports System.Threading

Friend NotInheritable Class PorcentajeEndMarcajeDetalleExcel

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Describes one output column: the pivot column it reads, its requested title, and the unique
    ''' title it was given. For a state column it also holds the END prefix used to find the
    ''' companion "_estado_cod" column.
    ''' </summary>
    Private Class ColExport
        Public NombreOrigen As String
        Public Titulo As String
        Public TituloUnico As String
        Public EsEstado As Boolean
        Public PrefEnd As String
    End Class

    ''' <summary>
    ''' Returns an empty table named "Detalle" when the pivot is empty or none of the expected
    ''' columns exist. Output cells are always strings, and source columns that are absent are
    ''' skipped without error.
    ''' </summary>
    Public Shared Function ConstruirTablaExportPivot(dtPivot As DataTable, idAsunto As Integer, Optional endsOcultos As ICollection(Of String) = Nothing) As DataTable
        Dim res As New DataTable("Detalle")
        If dtPivot Is Nothing OrElse dtPivot.Rows.Count = 0 Then
            Return res
        End If

        ' END codes come in canonical order, so the END column blocks keep a stable left-to-right
        ' order in the sheet.
        Dim codEndCols As List(Of String) = PorcentajeEndLiberacionConsultas.OrdenarCodEndsCanonicamente _
            (PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(idAsunto))
        If codEndCols Is Nothing Then codEndCols = New List(Of String)()

        Dim cols As New List(Of ColExport)()
        AnadirColBase(cols, dtPivot, "cod_isometrico", "Isométrico")
        AnadirColBase(cols, dtPivot, "cod_linea", "Línea")
        AnadirColBase(cols, dtPivot, "cod_spool", "Spool")
        AnadirColBase(cols, dtPivot, "cod_union", "Unión")
        AnadirColBase(cols, dtPivot, "especificacion", "Esp.")
        AnadirColBase(cols, dtPivot, "material", "Material")
        AnadirColBase(cols, dtPivot, "tipo_union", "TU")
        AnadirColBase(cols, dtPivot, "zona", "Zona")
        AnadirColBase(cols, dtPivot, "diametro", "Ø")
        AnadirColBase(cols, dtPivot, "schedule", "Sch.")
        AnadirColBase(cols, dtPivot, "cod_soldado", "Soldador")
        AnadirColBase(cols, dtPivot, "wps_produccion", "WPS prod.")
        ' The production notice column is exported only when at least one row has non-blank text,
        ' so an all-empty column is left out.
        If dtPivot.Columns.Contains("aviso_produccion") AndAlso TablaTieneTexto(dtPivot, "aviso_produccion") Then
            AnadirColBase(cols, dtPivot, "aviso_produccion", "Aviso prod.")
        End If
        AnadirColBase(cols, dtPivot, "end_ut_rx_efectivo", "Rx/PAUT")
        AnadirColBase(cols, dtPivot, "marcada", "Marcada")

        For Each cod As String In codEndCols
            If String.IsNullOrWhiteSpace(cod) Then Continue For
            ' Blank codes and END blocks hidden by the user produce no columns at all.
            If Not PorcentajeEndMarcajeDetalleEndsVisibles.BloqueEndEsVisible(cod, endsOcultos) Then Continue For
            Dim pref As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(cod)
            Dim et As String = cod.Trim()
            AnadirColEnd(cols, dtPivot, pref & "_pct", et & " %end")
            AnadirColEnd(cols, dtPivot, pref & "_req", et & " req")
            ' Only the state column is marked as a state, so only it goes through the state-text
            ' translation in ValorCeldaExport.
            AnadirColEnd(cols, dtPivot, pref & "_estado", et & " estado", True, pref)
            AnadirColEnd(cols, dtPivot, pref & "_confirmado", et & " confirmado")
            AnadirColEnd(cols, dtPivot, pref & "_batch", et & " batch")
        Next

        If cols.Count = 0 Then Return res

        ' Titles are deduplicated ignoring case by adding a counter suffix. For example, a second
        ' "Zona" becomes "Zona (2)" and a third becomes "Zona (3)".
        Dim usados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each c As ColExport In cols
            Dim tit As String = c.Titulo
            Dim n As Integer = 1
            While Not usados.Add(tit)
                n += 1
                tit = c.Titulo & " (" & n.ToString(CultureInfo.InvariantCulture) & ")"
            End While
            c.TituloUnico = tit
            ' Columns are added in the same order as cols, which lets the row loop fill cells by
            ' index i.
            res.Columns.Add(tit, GetType(String))
        Next

        For Each row As DataRow In dtPivot.Rows
            Dim nr As DataRow = res.NewRow()
            For i As Integer = 0 To cols.Count - 1
                nr(i) = ValorCeldaExport(row, cols(i))
            Next
            res.Rows.Add(nr)
        Next

        Return res
    End Function

    Private Shared Sub AnadirColBase(cols As List(Of ColExport), dt As DataTable,
                                     nombre As String, titulo As String)
        If Not dt.Columns.Contains(nombre) Then Return
        cols.Add(New ColExport() With {.NombreOrigen = nombre, .Titulo = titulo})
    End Sub

    Private Shared Sub AnadirColEnd(cols As List(Of ColExport), dt As DataTable,
                                    nombre As String, titulo As String,
                                    Optional esEstado As Boolean = False,
                                    Optional pref As String = "")
        If Not dt.Columns.Contains(nombre) Then Return
        cols.Add(New ColExport() With {.NombreOrigen = nombre, .Titulo = titulo, .EsEstado = esEstado, .PrefEnd = pref})
    End Sub

    Private Shared Function TablaTieneTexto(dt As DataTable, col As String) As Boolean
        If dt Is Nothing OrElse Not dt.Columns.Contains(col) Then Return False
        For Each r As DataRow In dt.Rows
            If r.IsNull(col) Then Continue For
            If Convert.ToString(r(col), CultureInfo.InvariantCulture).Trim().Length > 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns "" for missing input and for DBNull. Dates use dd/MM/yyyy. Decimal, Double and
    ''' Single values use the "0.##" format in the current culture, so 3.456 gives "3.46" and 2.0
    ''' gives "2". Any other value is converted to trimmed text.
    ''' </summary>
    Private Shared Function ValorCeldaExport(row As DataRow, col As ColExport) As String
        If col Is Nothing OrElse row Is Nothing Then Return ""

        If col.EsEstado Then
            Dim raw As String = TextoCelda(row, col.NombreOrigen)
            ' A raw value that already looks like display text is returned unchanged. That means
            ' it contains a space, starts with "←", contains "á" or "é", or starts with an
            ' uppercase letter but is not a known code. "Liberado" still counts as a code, because
            ' SoloCodigoEstado compares in lowercase.
            If raw.Length > 0 AndAlso (raw.IndexOf(" "c) >= 0 OrElse raw.StartsWith("←", StringComparison.Ordinal) _
                    OrElse raw.IndexOf("á"c) >= 0 OrElse raw.IndexOf("é"c) >= 0 _
                    OrElse (Char.IsUpper(raw(0)) AndAlso Not SoloCodigoEstado(raw))) Then
                Return raw
            End If
            Dim cod As String = ""
            If Not String.IsNullOrWhiteSpace(col.PrefEnd) Then
                ' The companion "<prefix>_estado_cod" column wins over the raw value. When it is
                ' absent or blank, the raw value is translated instead.
                cod = TextoCelda(row, col.PrefEnd & "_estado_cod")
            End If
            If cod.Length = 0 Then cod = raw
            Return PorcentajeEndGridEstilo.TextoEstadoMarcaje(cod)
        End If

        Dim v As Object = row(col.NombreOrigen)
        If v Is Nothing OrElse IsDBNull(v) Then Return ""

        If TypeOf v Is DateTime Then
            Dim dtv As DateTime = CType(v, DateTime)
            ' A year-1 value, which is DateTime.MinValue, is exported as blank rather than as
            ' 01/01/0001.
            Return If(dtv.Year > 1, dtv.ToString("dd/MM/yyyy", CultureInfo.CurrentCulture), "")
        End If
        If TypeOf v Is Date Then
            Dim d As Date = CType(v, Date)
            Return If(d.Year > 1, d.ToString("dd/MM/yyyy", CultureInfo.CurrentCulture), "")
        End If
        If TypeOf v Is Decimal OrElse TypeOf v Is Double OrElse TypeOf v Is Single Then
            Return Convert.ToDecimal(v, CultureInfo.InvariantCulture).ToString("0.##", CultureInfo.CurrentCulture)
        End If

        Return Convert.ToString(v, CultureInfo.CurrentCulture).Trim()
    End Function

    ''' <summary>
    ''' Errors are returned as text instead of thrown. Exceptions from creating the directory or
    ''' exporting become their message. An empty string means the file was written.
    ''' </summary>
    Public Shared Function ExportarTabla(dtExport As DataTable, rutaSalida As String, asunto As Integer, authId As String, idCliente As Integer) As String
        If dtExport Is Nothing OrElse dtExport.Columns.Count = 0 Then Return "No hay columnas para exportar."
        If String.IsNullOrWhiteSpace(rutaSalida) Then Return "Ruta de salida vacía."

        Try
            Dim dir As String = System.IO.Path.GetDirectoryName(rutaSalida)
            If Not String.IsNullOrWhiteSpace(dir) AndAlso Not System.IO.Directory.Exists(dir) Then
                System.IO.Directory.CreateDirectory(dir)
            End If

            ' Numeric identifiers are passed as invariant-culture strings, and a null authId
            ' becomes an empty string.
            Dim formatosExcel As New Formatos_Excel(asunto.ToString(CultureInfo.InvariantCulture), If(authId, ""), idCliente.ToString(CultureInfo.InvariantCulture))
            If Not formatosExcel.ExportarDataTableAExcel(dtExport, rutaSalida, "Detalle", "detalle_marcaje") Then
                Return "No se pudo generar el Excel."
            End If
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs the export on a dedicated STA thread, then returns the same message contract as
    ''' ExportarTabla.
    ''' </summary>
    Public Shared Function ExportarTablaEnHiloSta(dtExport As DataTable, rutaSalida As String, asunto As Integer, authId As String, idCliente As Integer) As String
        ' If the thread ends without assigning a result, this default message is returned.
        Dim err As String = "Error desconocido al exportar."
        Dim ex As Exception = Nothing

        Dim hilo As New Thread(Sub()
                                   Try
                                       err = ExportarTabla(dtExport, rutaSalida, asunto, authId, idCliente)
                                   Catch e As Exception
                                       ex = e
                                   End Try
                               End Sub)
        hilo.IsBackground = True
        ' The apartment state must be set before Start. Setting it afterwards throws.
        hilo.SetApartmentState(ApartmentState.STA)
        hilo.Start()
        ' Join blocks the caller until the export ends, so err and ex are read only after the
        ' thread has finished writing them.
        hilo.Join()

        If ex IsNot Nothing Then Return ex.Message
        Return If(err, "")
    End Function

    Private Shared Function TextoCelda(row As DataRow, col As String) As String
        ' Returns an empty string for a null row, a blank name, a column that does not exist, or
        ' DBNull, so callers can test only Length.
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(col) OrElse Not row.Table.Columns.Contains(col) Then Return ""
        If row.IsNull(col) Then Return ""
        Return Convert.ToString(row(col), CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Matches the raw state codes after trimming and ignoring case. ValorCeldaExport uses it to
    ''' tell a capitalised code from text that is already a label.
    ''' </summary>
    Private Shared Function SoloCodigoEstado(s As String) As Boolean
        Select Case s.Trim().ToLowerInvariant()
            Case "sin_marcar", "marcado", "remesa", "informe", "informe_rechazado", "rechazado",
                 "liberado", "ok_sin_informe", "n_a_sin_informe"
                Return True
            Case Else
                Return False
        End Select
    End Function
End Class
