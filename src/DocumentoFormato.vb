''' <summary>
''' Definición de formato de exportación: una fila de
''' <c>DodoM_doc_formato</c> (el «documento-lista» a exportar: LINELIST,
''' PUNCHLIST, BLINDLIST, etc.) con sus columnas en
''' <c>DodoM_doc_formato_columna</c>. Este objeto solo lee la definición.
''' </summary>
Public Class DocumentoFormato

    ''' <summary>Código del documento LineList.</summary>
    Public Const CodLineList As String = "LINELIST"
    ''' <summary>Código del documento PunchList.</summary>
    Public Const CodPunchList As String = "PUNCHLIST"
    ''' <summary>Código del documento BlindList.</summary>
    Public Const CodBlindList As String = "BLINDLIST"
    ''' <summary>Código del documento Checklist DDCC.</summary>
    Public Const CodChecklistDdcc As String = "CHECKLIST_DDCC"
    ''' <summary>Código del Dosier de Calidad.</summary>
    Public Const CodDosierCalidad As String = "DOSSIER_CALIDAD"

    Public Property Id As Integer
    Public Property Cod As String = ""
    Public Property Nombre As String = ""
    Public Property Titulo As String = ""
    Public Property Subtitulo As String = ""
    Public Property Hoja As String = "Datos"
    Public Property Orientacion As String = "H"
    Public Property Papel As String = "A4"
    Public Property AjustarAncho As Boolean = True

    Public Property Columnas As New List(Of Columna)

    ''' <summary>Horizontal (apaisado) salvo que la orientación sea "V" (vertical).</summary>
    Public ReadOnly Property EsApaisado As Boolean
        Get
            ' Anything other than "V", including empty or unknown values, is treated as landscape.
            Return Not String.Equals(Orientacion, "V", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Carga el formato de <paramref name="cod"/> para un asunto + cliente:
    ''' primero la definición específica de ese asunto/cliente y, si no existe,
    ''' la genérica (asunto/cliente nulos). Devuelve <c>Nothing</c> si no hay
    ''' ninguna.
    ''' </summary>
    Public Shared Function Cargar(fn As Funciones, cod As String, idAsunto As Integer, idCliente As Integer) As DocumentoFormato
        ' Boolean sort keys put 0 (false) first, so rows naming the case come before generic ones.
        ' Case outranks client: a row with only the case set beats a row with only the client set.
        ' LIMIT 1 keeps the top row.
        Dim sql As String =
            "SELECT id_doc_formato, cod_formato, nombre, IFNULL(titulo,'') AS titulo," &
            "        IFNULL(subtitulo,'') AS subtitulo, hoja, orientacion, papel, ajustar_ancho" &
            " FROM DodoM_doc_formato" &
            " WHERE f_eliminar IS NULL" &
            "   AND cod_formato = '" & cod.Replace("'", "''") & "'" &
            "   AND (id_asunto = " & idAsunto & " OR id_asunto IS NULL)" &
            "   AND (id_cliente = " & idCliente & " OR id_cliente IS NULL)" &
            " ORDER BY (id_asunto IS NULL), (id_cliente IS NULL)" &
            " LIMIT 1"
        Dim dt = fn.Consulta_datatable(sql)
        ' Returns Nothing when neither a specific nor a generic definition exists.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
        Dim r = dt.Rows(0)
        Dim f As New DocumentoFormato With {
            .Id = Convert.ToInt32(r("id_doc_formato"), System.Globalization.CultureInfo.InvariantCulture),
            .Cod = Texto(r, "cod_formato"),
            .Nombre = Texto(r, "nombre"),
            .Titulo = Texto(r, "titulo"),
            .Subtitulo = Texto(r, "subtitulo"),
            .Hoja = Texto(r, "hoja"),
            .Orientacion = Texto(r, "orientacion"),
            .Papel = Texto(r, "papel"),
            .AjustarAncho = Convert.ToInt32(r("ajustar_ancho"), System.Globalization.CultureInfo.InvariantCulture) = 1
        }
        ' IFNULL turns a null width into 0 so the conversion below cannot fail. A null decimals
        ' value stays Nothing.
        Dim dtC = fn.Consulta_datatable("SELECT campo, IFNULL(grupo,'') AS grupo, rotulo, IFNULL(unidad,'') AS unidad," &
            "                    IFNULL(ancho,0) AS ancho, alineacion, decimales" &
            " FROM DodoM_doc_formato_columna" &
            " WHERE f_eliminar IS NULL AND id_doc_formato = " & f.Id &
            " ORDER BY orden")
        If dtC IsNot Nothing Then
            For Each rc As DataRow In dtC.Rows
                f.Columnas.Add(New Columna With {
                    .Campo = Texto(rc, "campo"),
                    .Grupo = Texto(rc, "grupo"),
                    .Rotulo = Texto(rc, "rotulo"),
                    .Unidad = Texto(rc, "unidad"),
                    .Ancho = Convert.ToInt32(rc("ancho"), System.Globalization.CultureInfo.InvariantCulture),
                    .Alineacion = Texto(rc, "alineacion"),
                    .Decimales = If(IsDBNull(rc("decimales")), New Integer?, Convert.ToInt32(rc("decimales"), System.Globalization.CultureInfo.InvariantCulture))
                })
            Next
        End If
        Return f
    End Function

    ''' <summary>Campos fuente (sin repetir) que usa el formato.</summary>
    Public Function CamposPedidos() As List(Of String)
        ' Duplicates are removed ignoring case. The first spelling is kept, in column order.
        Return Columnas.Select(Function(c) c.Campo).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Aplica el formato de página y la orientación definidos para la sección
    ''' <paramref name="codSeccion"/> sobre los del documento; si la sección no
    ''' tiene valor se mantiene el del documento. Cualquier fallo deja el
    ''' formato tal cual estaba, sin romper el flujo de exportación.
    ''' </summary>
    Public Sub AplicarPreferenciaPaginaSeccion(fn As Funciones, codSeccion As String)
        If fn Is Nothing OrElse String.IsNullOrWhiteSpace(codSeccion) Then Return
        Try
            ' Both sides of the section code comparison are converted to latin1, so the match does
            ' not depend on the column's own character set.
            Dim dtP As DataTable = fn.Consulta_datatable_sin_aviso(
                "SELECT CONVERT(IFNULL(p.formato_pagina,'') USING latin1) AS papel," &
                "        CONVERT(IFNULL(p.orientacion,'') USING latin1) AS orientacion" &
                " FROM DodoM_doc_dosier_seccion s" &
                " INNER JOIN DodoM_doc_seccion_pagina p" &
                "         ON p.id_dosier_seccion = s.id_dosier_seccion AND p.f_eliminar IS NULL" &
                " WHERE s.f_eliminar IS NULL" &
                "   AND CONVERT(s.cod_seccion USING latin1) = '" & Esc(codSeccion) & "'" &
                " LIMIT 1", 30)
            If dtP Is Nothing OrElse dtP.Rows.Count = 0 Then Return
            Dim papelSeccion As String = Convert.ToString(dtP.Rows(0)("papel")).Trim()
            If papelSeccion <> "" Then Papel = papelSeccion
            Dim orient As String = Convert.ToString(dtP.Rows(0)("orientacion")).Trim()
            ' A value such as "LANDSCAPE" becomes "H". Any other non-empty value, for example
            ' "PORTRAIT", becomes "V". An empty value keeps the document's orientation.
            If orient <> "" Then
                ' Empieza por LAND = apaisado (horizontal); cualquier otra cosa = vertical.
                Orientacion = If(orient.StartsWith("LAND", StringComparison.OrdinalIgnoreCase), "H", "V")
            End If
        Catch ex As Exception
            ' No toca el flujo de exportación.
        End Try
    End Sub

    Private Shared Function Esc(s As String) As String
        ' Nothing becomes "", and single quotes are doubled for the SQL literal.
        Return (If(s, "")).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Filtra <paramref name="campos"/> dejando solo las columnas que EXISTEN
    ''' hoy en <paramref name="tabla"/> (information_schema). Así las columnas
    ''' que el formato declara pero aún no existen en la BD no rompen la
    ''' exportación: se omiten.
    ''' </summary>
    Public Shared Function CamposExistentes(fn As Funciones, tabla As String, campos As IEnumerable(Of String)) As List(Of String)
        ' Blank names are dropped even when the method returns early.
        Dim lista = If(campos Is Nothing, Enumerable.Empty(Of String)(), campos).Where(Function(c) Not String.IsNullOrWhiteSpace(c)).ToList()
        ' The table name is concatenated into the SQL, so only letters, digits and underscores are
        ' let through. Any other name returns the list unfiltered.
        If lista.Count = 0 OrElse fn Is Nothing OrElse String.IsNullOrWhiteSpace(tabla) OrElse
           Not System.Text.RegularExpressions.Regex.IsMatch(tabla, "^[A-Za-z0-9_]+$") Then Return lista
        Try
            Dim dt As DataTable = fn.Consulta_datatable_sin_aviso(
                "SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = '" & tabla & "'", 30)
            ' When no columns are found, for example because the table does not exist, nothing is
            ' filtered out. The list is returned as given, not emptied.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return lista
            Dim cols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each r As DataRow In dt.Rows
                cols.Add(Convert.ToString(r("COLUMN_NAME")).Trim())
            Next
            ' Matching trims and ignores case. The caller's spelling, order and duplicates are
            ' kept.
            Return lista.Where(Function(c) cols.Contains(c.Trim())).ToList()
        Catch ex As Exception
            ' On any failure the unfiltered list is returned, so the export continues with every
            ' requested field.
            Return lista
        End Try
    End Function

    Private Shared Function Texto(r As DataRow, col As String) As String
        ' A missing column or a DBNull gives "". Values are always trimmed.
        If Not r.Table.Columns.Contains(col) OrElse IsDBNull(r(col)) Then Return ""
        Return Convert.ToString(r(col)).Trim()
    End Function

    ''' <summary>Una columna del formato (campo fuente + rótulo + unidad).</summary>
    Public Class Columna
        Public Property Campo As String = ""
        Public Property Grupo As String = ""
        Public Property Rotulo As String = ""
        Public Property Unidad As String = ""
        Public Property Ancho As Integer
        Public Property Alineacion As String = "I"
        Public Property Decimales As Integer? = Nothing

        Public ReadOnly Property RotuloCompleto As String
            Get
                ' The unit goes on a second line, so "Diameter" with "mm" gives "Diameter" + LF +
                ' "mm".
                Return If(Unidad = "", Rotulo, Rotulo & vbLf & Unidad)
            End Get
        End Property
    End Class

End Class
