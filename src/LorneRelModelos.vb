''' <summary>
''' Holds the outcome of an import as plain properties and builds a readable list of proposed DML
''' operations from resolved row plans. AplicarPlanesResueltos walks each plan's operations, turns
''' each one into a display row through the private formatting helpers, and counts inserts, updates,
''' unchanged rows and warnings. The helpers share one value formatter, so keys, reference filters
''' and column lists render dates and long text the same way. A second class carries the result of a
''' companion load, with lists of header messages.
''' </summary>
Public Class LorneRelResumenImportacion
    Public Property RutaFicheroCompleta As String
    Public Property NombreFichero As String
    Public Property HashSha256 As String
    Public Property TamanoBytes As Long
    Public Property IdAsunto As Integer
    Public Property LimpiarDesglosePrevio As Boolean
    Public Property LineasDatosNoVacias As Integer
    Public Property IdFicheroGenerado As Long
    Public Property FilasStagingInsertadas As Integer
    Public Property CeldasDescartadasEncodingInvalido As Integer
    Public Property Fase1Ok As Boolean
    Public Property MensajeFase1 As String
    Public Property CamposCatalogoNuevos As New List(Of String)
    Public Property ColumnasNuevasDesglose As New List(Of String)
    Public Property ColumnasNuevasSoloTablaValores As New List(Of String)
    Public Property OperacionesDml As New List(Of LorneRelResumenOperacionDmlVista)
    Public Property ContadorDmlCandidatasClasificacion As Integer
    Public Property ContadorDmlEjecutablesCrudo As Integer
    Public Property ContadorDmlEjecutablesConsolidadas As Integer
    Public Property ContadorInsert As Integer
    Public Property ContadorUpdate As Integer
    Public Property ContadorSinCambios As Integer
    Public Property ContadorAvisos As Integer
    Public Property ResumenConciliacionControlIds As String
    Public Property FaseEscrituraDmlEjecutada As Boolean
    Public Property FaseEscrituraDmlOk As Boolean
    Public Property MensajeEscrituraDml As String

    ''' <summary>
    ''' Rebuilds OperacionesDml and the counters from scratch, so a second call replaces earlier
    ''' results instead of adding to them. A null list leaves everything empty and zeroed.
    ''' </summary>
    Public Sub AplicarPlanesResueltos(planes As List(Of LorneRelPlanFilaImportacion))
        OperacionesDml.Clear()
        ContadorInsert = 0
        ContadorUpdate = 0
        ContadorSinCambios = 0
        ContadorAvisos = 0
        ContadorDmlCandidatasClasificacion = 0
        ContadorDmlEjecutablesCrudo = 0
        ContadorDmlEjecutablesConsolidadas = 0

        If planes Is Nothing Then Exit Sub

        For Each plan In planes
            ' Null plans, plans without operations and null operations are skipped, so they add no
            ' row and no count.
            If plan?.Operaciones Is Nothing Then Continue For
            For Each op In plan.Operaciones
                If op Is Nothing Then Continue For

                Dim vista As New LorneRelResumenOperacionDmlVista() With {
                    .NumLineaFichero = op.NumLineaFichero,
                    .IdDesglose = op.IdDesglose,
                    .TablaDestino = If(op.TablaDestino, ""),
                    .ColumnaClave = If(op.ColumnaClaveTabla, ""),
                    .ValorClaveResumido = FormatearValorClave(op),
                    .DetalleValores = CompactarColumnasValores(op),
                    .Comentario = If(op.Comentario, "")
                }

                ' Each operation falls into exactly one class, so the four class counters always
                ' add up to OperacionesDml.Count.
                Select Case op.Tipo
                    Case LorneRelTipoOperacionDml.Insert
                        vista.ClaseOperacion = "INSERT"
                        ContadorInsert += 1
                    Case LorneRelTipoOperacionDml.Update
                        vista.ClaseOperacion = "UPDATE"
                        ContadorUpdate += 1
                    Case Else
                        ' Any other type is split on its comment text. A comment containing
                        ' "coinciden" in any letter case counts as unchanged, and everything else,
                        ' including an empty comment, becomes a warning.
                        If If(op.Comentario, "").IndexOf("coinciden", StringComparison.OrdinalIgnoreCase) >= 0 Then
                            vista.ClaseOperacion = "SIN_CAMBIOS"
                            ContadorSinCambios += 1
                        Else
                            vista.ClaseOperacion = "AVISO"
                            ContadorAvisos += 1
                        End If
                End Select

                OperacionesDml.Add(vista)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Joins the key column's value with the reference filter. For key Id=5 and filter Codigo=A7
    ''' the result is "5 | Codigo=A7", and without a key column only the filter text is returned.
    ''' </summary>
    Private Shared Function FormatearValorClave(op As LorneRelOperacionDmlPropuesta) As String
        If op Is Nothing OrElse String.IsNullOrWhiteSpace(op.ColumnaClaveTabla) Then
            Return FormatearFiltroReferenciaResumen(op)
        End If
        Dim nombreClaveFis = op.ColumnaClaveTabla
        Dim valorFisico As Object = Nothing
        If op.ColumnasValores IsNot Nothing Then
            For Each kv In op.ColumnasValores
                ' Key names match without regard to case and the first match wins. If nothing
                ' matches, the value stays Nothing and renders as empty.
                If String.Equals(kv.Key, nombreClaveFis, StringComparison.OrdinalIgnoreCase) Then
                    valorFisico = kv.Value
                    Exit For
                End If
            Next
        End If
        Dim valFisStr = ValorParaResumen(valorFisico)
        Dim filtroStr = FormatearFiltroReferenciaResumen(op)
        If filtroStr.Length = 0 Then Return valFisStr
        If valFisStr.Length = 0 Then Return filtroStr
        Return $"{valFisStr} | {filtroStr}"
    End Function

    ''' <summary>
    ''' Returns "name=value" only when there is both a non-blank filter column and a non-null value.
    ''' Otherwise it returns an empty string, which callers test by length.
    ''' </summary>
    Private Shared Function FormatearFiltroReferenciaResumen(op As LorneRelOperacionDmlPropuesta) As String
        If op Is Nothing Then Return ""
        Dim nombreFiltroLogico = If(op.ColumnaFiltroReferenciaEnDestino, "").Trim()
        If nombreFiltroLogico.Length = 0 Then Return ""
        Dim valorFiltroObj As Object = op.ValorFiltroReferencia
        If valorFiltroObj Is Nothing OrElse TypeOf valorFiltroObj Is DBNull Then Return ""
        Return $"{nombreFiltroLogico}={ValorParaResumen(valorFiltroObj)}"
    End Function

    Private Shared Function CompactarColumnasValores(op As LorneRelOperacionDmlPropuesta) As String
        If op Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder()
        Dim filtroRef = FormatearFiltroReferenciaResumen(op)
        ' The filter comes first in brackets, so a row reads like "[Codigo=A7]; Id=5; Nombre=Ana".
        If filtroRef.Length > 0 Then sb.Append("[").Append(filtroRef).Append("]")
        If op.ColumnasValores Is Nothing OrElse op.ColumnasValores.Count = 0 Then Return sb.ToString()
        Dim claves = New List(Of String)(op.ColumnasValores.Keys)
        ' Sorting the column names gives the same order on every run, whatever order the
        ' dictionary holds them in.
        claves.Sort(StringComparer.OrdinalIgnoreCase)
        For Each k In claves
            Dim v = op.ColumnasValores(k)
            If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
            ' Null, DBNull and blank strings are left out, so the detail lists only columns with
            ' something to show.
            If TypeOf v Is String AndAlso String.IsNullOrWhiteSpace(DirectCast(v, String)) Then Continue For
            Dim s = ValorParaResumen(v)
            If sb.Length > 0 Then sb.Append("; ")
            sb.Append(k).Append("=").Append(s)
            ' The limit is checked after each append, so the text can pass 400 characters by one
            ' entry before the ellipsis is added and the loop stops.
            If sb.Length >= 400 Then sb.Append("…") : Exit For
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Dates use a fixed invariant pattern and other values use invariant conversion, so the output
    ''' does not depend on the machine's culture.
    ''' </summary>
    Private Shared Function ValorParaResumen(o As Object) As String
        If o Is Nothing OrElse TypeOf o Is DBNull Then Return ""
        If TypeOf o Is Date Then Return DirectCast(o, Date).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Dim s = Convert.ToString(o, Globalization.CultureInfo.InvariantCulture)
        ' A 200-character value becomes its first 117 characters plus an ellipsis, 118 characters
        ' in all.
        If s.Length > 120 Then s = s.Substring(0, 117) & "…"
        Return s
    End Function
End Class

''' <summary>
''' Plain result holder. The list properties start as empty lists, so callers can add messages
''' without null checks.
''' </summary>
Public Class LorneRelCompaneroCargaResultado

    Public Property IdFichero As Long
    Public Property IdCompaneroCarga As Long
    Public Property TotalFilas As Integer
    Public Property FilasMapeadas As Integer
    Public Property AvisosCabecera As New List(Of String)
    Public Property CabecerasNoMapeadas As New List(Of String)
    Public Property CabecerasImportablesFaltantes As New List(Of String)
    Public Property Ok As Boolean
    Public Property Mensaje As String
End Class
