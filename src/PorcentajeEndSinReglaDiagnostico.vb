' Fills a "pista" text column on rows of unions that have no END percentage rule, explaining per
' row why none applied. EnriquecerPistaSinRegla loads the asunto's rules once into ReglaDim values
' and then builds each row's hint with ConstruirPistaFila. A row missing specification, union
' type, zone or diameter text is asked to complete its data. Otherwise, each rule is scored with
' PuntuacionCoincidenciaRegla against the row's ids, and the hint reports the best partial
' matches.
Imports System.Globalization
Imports System.Text

Public Module PorcentajeEndSinReglaDiagnostico

    Public Sub EnriquecerPistaSinRegla(dt As DataTable, idAsunto As Integer)
        ' A Nothing or empty table, or an asunto id of 0 or less, returns without adding the
        ' column.
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse idAsunto <= 0 Then Return
        If Not dt.Columns.Contains("pista") Then dt.Columns.Add("pista", GetType(String))

        Dim reglas = CargarReglasDiagnostico(idAsunto)
        For Each row As DataRow In dt.Rows
            row("pista") = ConstruirPistaFila(row, reglas)
        Next
    End Sub

    ''' <summary>
    ''' A ReglaDim id left as Nothing means the rule does not restrict that criterion;
    ''' CampoReglaCoincide treats it as matching any union value.
    ''' </summary>
    Private Structure ReglaDim
        Public IdEspecificacion As Integer?
        Public IdTipoUnion As Integer?
        Public IdUbicacion As Integer?
        Public IdDiametro As Integer?
        Public IdMaterial As Integer?
        Public CodEnd As String
        Public Porcentaje As Decimal
    End Structure

    Private Function CargarReglasDiagnostico(idAsunto As Integer) As List(Of ReglaDim)
        Dim lista As New List(Of ReglaDim)
        Dim dt = PorcentajeEndLiberacionConsultas.CargarReglasDiagnosticoSinRegla(idAsunto)
        If dt Is Nothing Then Return lista

        For Each r As DataRow In dt.Rows
            ' A null cod_end becomes "" and a null porcentaje becomes 0. A rule with an empty code
            ' can still raise the best score but never adds a listed code.
            lista.Add(New ReglaDim With {
                .IdEspecificacion = LeerIdOpcional(r, "id_especificacion"),
                .IdTipoUnion = LeerIdOpcional(r, "id_tipo_union"),
                .IdUbicacion = LeerIdOpcional(r, "id_ubicacion"),
                .IdDiametro = LeerIdOpcional(r, "id_diametro"),
                .IdMaterial = LeerIdOpcional(r, "id_material"),
                .CodEnd = Convert.ToString(If(r.IsNull("cod_end"), "", r("cod_end")), CultureInfo.InvariantCulture).Trim(),
                .Porcentaje = If(r.IsNull("porcentaje"), 0D, Convert.ToDecimal(r("porcentaje"), CultureInfo.InvariantCulture))
            })
        Next
        Return lista
    End Function

    Private Function LeerIdOpcional(row As DataRow, col As String) As Integer?
        ' DataRow.IsNull throws if the column is absent, so the id columns must exist in the row's
        ' table.
        If row Is Nothing OrElse row.IsNull(col) Then Return Nothing
        Return Convert.ToInt32(row(col), CultureInfo.InvariantCulture)
    End Function

    Private Function ConstruirPistaFila(row As DataRow, reglas As List(Of ReglaDim)) As String
        Dim esp = TextoCelda(row, "especificacion")
        Dim tu = TextoCelda(row, "tipo_union")
        Dim zona = TextoCelda(row, "zona")
        Dim dia = TextoCelda(row, "diametro")
        Dim mat = TextoCelda(row, "material")

        ' Material is not part of this check, so a row with no material still gets a rule
        ' comparison.
        Dim faltaEsp = ValorVacio(esp)
        Dim faltaTu = ValorVacio(tu)
        Dim faltaZona = ValorVacio(zona)
        Dim faltaDia = ValorVacio(dia)

        If faltaEsp OrElse faltaTu OrElse faltaZona OrElse faltaDia Then
            Dim fur As New List(Of String)
            If faltaEsp Then fur.Add("Esp.")
            If faltaTu Then fur.Add("TU")
            If faltaZona Then fur.Add("Zona")
            If faltaDia Then fur.Add("Ø")
            Return "Completar datos de union: " & String.Join(", ", fur)
        End If

        Dim sb As New StringBuilder()
        sb.Append("Falta regla % END para Esp=").Append(esp).Append(", TU=").Append(tu).Append(", Zona=").Append(zona).Append(", Ø=").Append(dia)
        If Not ValorVacio(mat) Then sb.Append(", Mat=").Append(mat)

        If reglas Is Nothing OrElse reglas.Count = 0 Then
            sb.Append(" | Sin reglas cargadas en el asunto")
            Return sb.ToString()
        End If

        Dim idEsp = LeerIdOpcional(row, "id_especificacion")
        Dim idTu = LeerIdOpcional(row, "id_tipo_union")
        Dim idZona = LeerIdOpcional(row, "id_ubicacion")
        Dim idDia = LeerIdOpcional(row, "id_diametro")
        Dim idMat = LeerIdOpcional(row, "id_material")

        ' The score starts at 0, so rules scoring 0 are never listed. A higher score clears the
        ' set, leaving only codes from the best tier. For example, scores 2, 3, 3 keep just the
        ' two codes that scored 3.
        Dim mejorScore As Integer = 0
        Dim codigosParciales As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each r In reglas
            Dim score = PuntuacionCoincidenciaRegla(r, idEsp, idTu, idZona, idDia, idMat)
            If score > mejorScore Then
                mejorScore = score
                codigosParciales.Clear()
            End If
            If score = mejorScore AndAlso score > 0 AndAlso r.CodEnd <> "" Then
                codigosParciales.Add(r.CodEnd & " " & r.Porcentaje.ToString("0.##", CultureInfo.InvariantCulture) & "%")
            End If
        Next

        If mejorScore <= 0 Then
            sb.Append(" | Ninguna regla parcial coincide")
        ElseIf mejorScore >= 5 Then
            sb.Append(" | Revisar criterio material o regla duplicada/conflictiva")
        Else
            sb.Append(" | Reglas parecidas (").Append(mejorScore).Append("/5 criterios): ")
            ' At most four codes are shown, taken in the set's enumeration order.
            sb.Append(String.Join("; ", codigosParciales.Take(4)))
        End If

        Return sb.ToString()
    End Function

    Private Function PuntuacionCoincidenciaRegla(r As ReglaDim,
                                                 idEsp As Integer?,
                                                 idTu As Integer?,
                                                 idZona As Integer?,
                                                 idDia As Integer?,
                                                 idMat As Integer?) As Integer
        ' Scoring counts a matching prefix: a specification mismatch gives 0, and the first later
        ' mismatch stops counting. For example, matching specification and type with a zone
        ' mismatch scores 2, even if the diameter would match. The highest possible score is 5.
        Dim score As Integer = 0
        If CampoReglaCoincide(r.IdEspecificacion, idEsp) Then score += 1 Else Return 0
        If CampoReglaCoincide(r.IdTipoUnion, idTu) Then score += 1 Else Return score
        If CampoReglaCoincide(r.IdUbicacion, idZona) Then score += 1 Else Return score
        If CampoReglaCoincide(r.IdDiametro, idDia) Then score += 1 Else Return score
        If CampoReglaCoincide(r.IdMaterial, idMat) Then score += 1
        Return score
    End Function

    Private Function CampoReglaCoincide(idRegla As Integer?, idUnion As Integer?) As Boolean
        ' A rule value set against a union value of Nothing does not match, but a rule value of
        ' Nothing matches anything.
        If Not idRegla.HasValue Then Return True
        If Not idUnion.HasValue Then Return False
        Return idRegla.Value = idUnion.Value
    End Function

    Private Function ValorVacio(v As String) As Boolean
        v = If(v, "").Trim()
        ' After trimming, "", an em dash and a hyphen all count as empty.
        Return v = "" OrElse v = "—" OrElse String.Equals(v, "-", StringComparison.Ordinal)
    End Function

    Private Function TextoCelda(row As DataRow, col As String) As String
        ' A missing column or a DBNull value both read as "".
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return ""
        Return Convert.ToString(row(col), CultureInfo.InvariantCulture).Trim()
    End Function

End Module
