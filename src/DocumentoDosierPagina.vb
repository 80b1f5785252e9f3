' Holds the page settings of one document section and moves them to and from
' DodoM_doc_seccion_pagina. Cargar returns the newest non-deleted row for the section, or the
' defaults. Guardar normalizes the values, updates the known or found row, or inserts a new one,
' and then refreshes Id. The property initializers act as the defaults for PorDefecto and for
' every new instance. Values reach the SQL text as literals passed through Esc.
Imports System.Globalization

''' <summary>
''' Configuracion de pagina de una seccion del documento (Dosier), guardada en
''' DodoM_doc_seccion_pagina. Si no hay fila para la seccion se usan los valores por defecto.
''' </summary>
Public Class DocumentoDosierPagina
    ''' <summary>
    ''' 0 means no stored row is known; Guardar then looks one up and inserts only if none exists.
    ''' </summary>
    Public Property Id As Integer
    ''' <summary>
    ''' This must be greater than 0. Otherwise Cargar skips the query and Guardar writes nothing.
    ''' </summary>
    Public Property IdDosierSeccion As Integer
    Public Property FormatoPagina As String = "A4"             ' A4 / A3 / Letter
    Public Property Orientacion As String = "PORTRAIT"           ' PORTRAIT / LANDSCAPE
    Public Property MostrarEncabezado As Boolean = True
    Public Property TextoEncabezado As String = ""
    Public Property MostrarPie As Boolean = True
    ''' <summary>
    ''' Guardar also writes this value whenever FormatoPie is blank.
    ''' </summary>
    Public Property FormatoPie As String = "pag. {n}/{total}"
    Public Property Numeracion As String = "DOSIER"              ' DOSIER / DOCUMENTO

    ''' <summary>
    ''' The result has Id 0, so a later Guardar looks for an existing row before inserting.
    ''' </summary>
    Public Shared Function PorDefecto(ByVal idDosierSeccion As Integer) As DocumentoDosierPagina
        Return New DocumentoDosierPagina() With {.IdDosierSeccion = idDosierSeccion}
    End Function

    Public Shared Function Cargar(ByVal fn As Funciones, ByVal idDosierSeccion As Integer) As DocumentoDosierPagina
        ' A zero or negative section id never reaches the database.
        If idDosierSeccion <= 0 Then Return PorDefecto(idDosierSeccion)
        Try
            Dim dt As DataTable = fn.Consulta_datatable(
                "SELECT id_doc_seccion_pagina, id_dosier_seccion," & vbCrLf &
                "                        CONVERT(formato_pagina USING latin1) AS formato_pagina," & vbCrLf &
                "                        orientacion, mostrar_encabezado," & vbCrLf &
                "                        CONVERT(IFNULL(texto_encabezado,'') USING latin1) AS texto_encabezado," & vbCrLf &
                "                        mostrar_pie," & vbCrLf &
                "                        CONVERT(formato_pie USING latin1) AS formato_pie," & vbCrLf &
                "                        numeracion" & vbCrLf &
                "                 FROM DodoM_doc_seccion_pagina" & vbCrLf &
                "                 WHERE f_eliminar IS NULL AND id_dosier_seccion = " & idDosierSeccion.ToString(CultureInfo.InvariantCulture) & " ORDER BY id_doc_seccion_pagina DESC LIMIT 1")
            ' Only the newest non-deleted row for the section is used.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return PorDefecto(idDosierSeccion)
            ' A NULL flag column reads as True. Otherwise only the value 1 is True, so a stored 2
            ' reads as False. A NULL text column becomes "" through Convert.ToString.
            Dim r As DataRow = dt.Rows(0)
            Return New DocumentoDosierPagina() With {
                .Id = Convert.ToInt32(r("id_doc_seccion_pagina"), CultureInfo.InvariantCulture),
                .IdDosierSeccion = idDosierSeccion,
                .FormatoPagina = Convert.ToString(r("formato_pagina")),
                .Orientacion = Convert.ToString(r("orientacion")),
                .MostrarEncabezado = IsDBNull(r("mostrar_encabezado")) OrElse Convert.ToInt32(r("mostrar_encabezado"), CultureInfo.InvariantCulture) = 1,
                .TextoEncabezado = Convert.ToString(r("texto_encabezado")),
                .MostrarPie = IsDBNull(r("mostrar_pie")) OrElse Convert.ToInt32(r("mostrar_pie"), CultureInfo.InvariantCulture) = 1,
                .FormatoPie = Convert.ToString(r("formato_pie")),
                .Numeracion = Convert.ToString(r("numeracion"))
            }
        Catch
            ' Any failure falls back to defaults, including a missing table. The caller cannot tell
            ' stored values from defaults; Guardar looks up the stored row before inserting.
            Return PorDefecto(idDosierSeccion)
        End Try
    End Function

    ''' <summary>
    ''' Orientation and numbering are stored as one of two values, and anything unrecognized falls
    ''' back. For example, "landscape" becomes "LANDSCAPE", while "" becomes "PORTRAIT" and "x"
    ''' becomes "DOSIER". FormatoPagina is escaped but not limited to a list.
    ''' </summary>
    Public Sub Guardar(ByVal fn As Funciones, ByVal authId As Integer)
        If IdDosierSeccion <= 0 Then Exit Sub
        Dim sAuth As String = authId.ToString(CultureInfo.InvariantCulture)
        Dim fmt As String = Esc(FormatoPagina)
        Dim ori As String = If(String.Equals(Orientacion, "LANDSCAPE", StringComparison.OrdinalIgnoreCase), "LANDSCAPE", "PORTRAIT")
        Dim fPie As String = Esc(If(String.IsNullOrWhiteSpace(FormatoPie), "pag. {n}/{total}", FormatoPie))
        Dim fEnc As String = Esc(If(TextoEncabezado, ""))
        Dim num As String = If(String.Equals(Numeracion, "DOCUMENTO", StringComparison.OrdinalIgnoreCase), "DOCUMENTO", "DOSIER")
        Dim attenc As Integer = If(MostrarEncabezado, 1, 0)
        Dim attp As Integer = If(MostrarPie, 1, 0)
        ' The lookup by section turns a save from a default instance into an update of the
        ' existing row, not a second row.
        If Id <= 0 Then Id = IdExistente(fn)
        If Id > 0 Then
            ' The UPDATE also requires f_eliminar IS NULL. If the row was marked deleted after Id
            ' was known, no row changes and nothing is inserted.
            fn.ejecutar_update(
                "UPDATE DodoM_doc_seccion_pagina SET formato_pagina='" & fmt & "', orientacion='" & ori &
                "', mostrar_encabezado=" & attenc & ", texto_encabezado='" & fEnc &
                "', mostrar_pie=" & attp & ", formato_pie='" & fPie & "', numeracion='" & num &
                "' WHERE id_doc_seccion_pagina=" & Id.ToString(CultureInfo.InvariantCulture) & " AND f_eliminar IS NULL")
        Else
            fn.ejecutar_update(
                "INSERT INTO DodoM_doc_seccion_pagina (id_dosier_seccion, formato_pagina, orientacion, " &
                "mostrar_encabezado, texto_encabezado, mostrar_pie, formato_pie, numeracion, e_crear, f_crear) VALUES (" &
                IdDosierSeccion.ToString(CultureInfo.InvariantCulture) & ",'" & fmt & "','" & ori &
                "'," & attenc & ",'" & fEnc & "'," & attp & ",'" & fPie & "','" & num & "'," & sAuth & ", NOW())")
            ' Re-reads the table to learn the new row's id. This takes the newest non-deleted row
            ' for the section, the same rule Cargar uses.
            Id = IdExistente(fn)
        End If
    End Sub

    ''' <summary>
    ''' Returns the highest non-deleted id for the section, or 0 when there is none.
    ''' </summary>
    Private Function IdExistente(ByVal fn As Funciones) As Integer
        Dim dt As DataTable = fn.Consulta_datatable(
            "SELECT id_doc_seccion_pagina FROM DodoM_doc_seccion_pagina WHERE f_eliminar IS NULL AND id_dosier_seccion = " &
            IdDosierSeccion.ToString(CultureInfo.InvariantCulture) & " ORDER BY id_doc_seccion_pagina DESC LIMIT 1")
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0
        Return Convert.ToInt32(dt.Rows(0)(0), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A null input becomes "". Backslashes are doubled and single quotes doubled. For example,
    ''' "pag. 'A'\1" becomes "pag. ''A''\\1".
    ''' </summary>
    Private Shared Function Esc(ByVal s As String) As String
        Return (If(s, "")).Replace("\", "\\").Replace("'", "''")
    End Function
End Class
