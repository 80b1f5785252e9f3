' Builds the SQL for a cascading picker that narrows isometrics to spools to unions, each query
' returning an id column and a latin1 cod column, and moves the marked items into or out of a
' circuit. Queries that depend on a circuit take their FROM clause and circuit filter from
' CircuitoSpoolAsignacion with the tramo alias "trm". Ids reach the SQL as IN lists built by
' Lista. Aplicar checks the subject's mode first: in spool mode it delegates to
' CircuitoSpoolAsignacion, otherwise it updates the unions table directly.
Imports System.Globalization
Imports MySqlConnector

''' <summary>
''' Alcance del circuito: consultas del selector en cascada isométricos → spools → uniones
''' (listas "(id) cod" para SelectorLista) y la asignación o retirada de lo marcado.
''' Respeta el modo del asunto (UNION o SPOOL) a través de CircuitoSpoolAsignacion.
''' </summary>
Public Module CircuitoAlcanceConsultas

    ''' <summary>Nivel del alcance sobre el que se actúa.</summary>
    Public Enum Nivel
        Isometrico
        Spool
        Union
    End Enum

    ''' <summary>
    ''' Plural label used in the message that Aplicar returns. Isometrico, and any value not listed,
    ''' gives "isométricos".
    ''' </summary>
    Public Function TituloNivel(n As Nivel) As String
        Select Case n
            Case Nivel.Spool : Return "spools"
            Case Nivel.Union : Return "uniones"
            Case Else : Return "isométricos"
        End Select
    End Function

    ''' <summary>
    ''' Keeps only positive ids, drops duplicates and joins them with commas, so {3, -1, 3, 7} gives
    ''' "3,7". A Nothing or all-invalid input gives "0", which keeps the IN clause valid while
    ''' matching no row.
    ''' </summary>
    Private Function Lista(ids As IEnumerable(Of Integer)) As String
        Dim l = If(ids, Enumerable.Empty(Of Integer)()).Where(Function(x) x > 0).Distinct().
            Select(Function(x) x.ToString(CultureInfo.InvariantCulture)).ToList()
        ' Sin ids la lista queda en 0, que no casa con ningún registro.
        Return If(l.Count = 0, "0", String.Join(",", l))
    End Function

    Private Function Num(n As Integer) As String
        Return n.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Uniones vivas del circuito (FROM + WHERE sin cerrar).</summary>
    Private Function DesdeUnionesDelCircuito(idCircuito As Integer, idAsunto As Integer) As String
        ' Returns a FROM clause plus an open WHERE on live unions of the circuit, joined to live
        ' isometrics. Callers put their SELECT in front and append either ORDER BY or an AND
        ' condition.
        Return CircuitoSpoolAsignacion.SqlFromUnionesConTramo(idAsunto, "trm") &
               "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
               "WHERE u.f_eliminar IS NULL AND " & CircuitoSpoolAsignacion.SqlFiltroUnionPorCircuito(Num(idCircuito), idAsunto, "trm")
    End Function

    Public Function SqlIsometricos(idAsunto As Integer) As String
        Return "SELECT i.id_isometrico AS id, CONVERT(i.cod_isometrico USING latin1) AS cod " &
               "FROM gstpr_wm_isometricos i WHERE i.f_eliminar IS NULL AND i.id_asunto = " & Num(idAsunto) & " ORDER BY cod"
    End Function

    Public Function SqlIsometricosDelCircuito(idCircuito As Integer, idAsunto As Integer) As String
        Return "SELECT DISTINCT i.id_isometrico AS id, CONVERT(i.cod_isometrico USING latin1) AS cod " &
               DesdeUnionesDelCircuito(idCircuito, idAsunto) & " ORDER BY cod"
    End Function

    Public Function SqlSpoolsDeIsometricos(idsIso As IEnumerable(Of Integer)) As String
        ' Spools are reached through the unions of the chosen isometrics, hence DISTINCT. The join
        ' condition drops deleted spools, and an empty selection yields IN (0).
        Return "SELECT DISTINCT t.id_tramo AS id, CONVERT(t.cod_tramo USING latin1) AS cod " &
               "FROM gstpr_wm_uniones u INNER JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo AND t.f_eliminar IS NULL " &
               "WHERE u.f_eliminar IS NULL AND u.id_isometrico IN (" & Lista(idsIso) & ") ORDER BY cod"
    End Function

    Public Function SqlSpoolsDeIsometricosDelCircuito(idsIso As IEnumerable(Of Integer), idCircuito As Integer, idAsunto As Integer) As String
        ' Same as SqlSpoolsDeIsometricos, but the unions must also pass the circuit filter, so
        ' only spools with at least one union in the circuit appear.
        Return "SELECT DISTINCT t.id_tramo AS id, CONVERT(t.cod_tramo USING latin1) AS cod " &
               CircuitoSpoolAsignacion.SqlFromUnionesConTramo(idAsunto, "trm") &
               "INNER JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo AND t.f_eliminar IS NULL " &
               "WHERE u.f_eliminar IS NULL AND u.id_isometrico IN (" & Lista(idsIso) & ") AND " &
               CircuitoSpoolAsignacion.SqlFiltroUnionPorCircuito(Num(idCircuito), idAsunto, "trm") & " ORDER BY cod"
    End Function

    Public Function SqlUnionesDeIsometricos(idsIso As IEnumerable(Of Integer)) As String
        Return "SELECT u.id_union AS id, CONVERT(u.cod_union USING latin1) AS cod FROM gstpr_wm_uniones u " &
               "WHERE u.f_eliminar IS NULL AND u.id_isometrico IN (" & Lista(idsIso) & ") ORDER BY cod"
    End Function

    Public Function SqlUnionesDeIsometricosDelCircuito(idsIso As IEnumerable(Of Integer), idCircuito As Integer, idAsunto As Integer) As String
        Return "SELECT u.id_union AS id, CONVERT(u.cod_union USING latin1) AS cod " &
               CircuitoSpoolAsignacion.SqlFromUnionesConTramo(idAsunto, "trm") &
               "WHERE u.f_eliminar IS NULL AND u.id_isometrico IN (" & Lista(idsIso) & ") AND " &
               CircuitoSpoolAsignacion.SqlFiltroUnionPorCircuito(Num(idCircuito), idAsunto, "trm") & " ORDER BY cod"
    End Function

    Public Function SqlUnionesDeSpools(idsSpool As IEnumerable(Of Integer)) As String
        ' Filters by id_tramo, so this is the level below a spool selection rather than below an
        ' isometric one.
        Return "SELECT u.id_union AS id, CONVERT(u.cod_union USING latin1) AS cod FROM gstpr_wm_uniones u " &
               "WHERE u.f_eliminar IS NULL AND u.id_tramo IN (" & Lista(idsSpool) & ") ORDER BY cod"
    End Function

    Public Function SqlUnionesDeSpoolsDelCircuito(idsSpool As IEnumerable(Of Integer), idCircuito As Integer, idAsunto As Integer) As String
        Return "SELECT u.id_union AS id, CONVERT(u.cod_union USING latin1) AS cod " &
               CircuitoSpoolAsignacion.SqlFromUnionesConTramo(idAsunto, "trm") &
               "WHERE u.f_eliminar IS NULL AND u.id_tramo IN (" & Lista(idsSpool) & ") AND " &
               CircuitoSpoolAsignacion.SqlFiltroUnionPorCircuito(Num(idCircuito), idAsunto, "trm") & " ORDER BY cod"
    End Function

    ''' <summary>Uniones sin circuito (efectivo) del asunto, rotuladas isométrico · spool · unión.</summary>
    Public Function SqlUnionesHuerfanas(idAsunto As Integer) As String
        Return SqlHuerfanas(idAsunto, "")
    End Function

    ''' <summary>Uniones sin circuito de los isométricos que ya tienen uniones en el circuito.</summary>
    Public Function SqlUnionesHuerfanasDeIsosDelCircuito(idCircuito As Integer, idAsunto As Integer) As String
        ' The extra filter starts with " AND" because SqlHuerfanas appends it right after its own
        ' IS NULL test. The subquery picks the isometrics that already have unions in the circuit.
        Return SqlHuerfanas(idAsunto, " AND u.id_isometrico IN (SELECT DISTINCT u.id_isometrico " &
                            DesdeUnionesDelCircuito(idCircuito, idAsunto) & ")")
    End Function

    Private Function SqlHuerfanas(idAsunto As Integer, filtroExtra As String) As String
        ' The label joins the isometric, spool and union codes with " · ". NULLIF(TRIM) turns a
        ' blank spool code into NULL and CONCAT_WS skips NULLs, so ISO-1, a blank spool and U3
        ' give "ISO-1 · U3". The LEFT JOIN keeps unions that have no spool, and orphan means the
        ' effective circuit column from SqlColIdCircuitoUnion is NULL.
        Return "SELECT u.id_union AS id, CONVERT(CONCAT_WS(' · ', i.cod_isometrico, NULLIF(TRIM(tt.cod_tramo), ''), u.cod_union) USING latin1) AS cod " &
               CircuitoSpoolAsignacion.SqlFromUnionesConTramo(idAsunto, "trm") &
               "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
               "LEFT JOIN gstpr_wm_tramos tt ON tt.id_tramo = u.id_tramo AND tt.f_eliminar IS NULL " &
               "WHERE u.f_eliminar IS NULL AND i.id_asunto = " & Num(idAsunto) &
               " AND " & CircuitoSpoolAsignacion.SqlColIdCircuitoUnion(idAsunto, "trm") & " IS NULL" & filtroExtra &
               " ORDER BY cod"
    End Function

    ''' <summary>
    ''' Mete (idCircuito &gt; 0) o saca (idCircuito = 0) del circuito idCircuitoQuitar lo marcado en el nivel dado.
    ''' Devuelve el aviso para el pie, o "" si no se ha cambiado nada.
    ''' </summary>
    Public Function Aplicar(n As Nivel, ids As List(Of Integer), idCircuito As Integer, idAsunto As Integer, authId As String, Optional idCircuitoQuitar As Integer = 0) As String
        ' Invalid and repeated ids are dropped first. With none left, nothing is touched and the
        ' caller gets an empty message.
        Dim validos As List(Of Integer) = If(ids, New List(Of Integer)).Where(Function(x) x > 0).Distinct().ToList()
        If validos.Count = 0 Then Return ""
        Dim hechos As Integer = 0
        Try
            If CircuitoSpoolAsignacion.EsModoSpool(idAsunto) Then
                ' Al quitar, solo los spools (o las uniones) de lo marcado que están en el circuito idCircuitoQuitar.
                Dim delCircuito As List(Of Integer) = If(idCircuito > 0, validos, IdsEnCircuito(n, validos, idCircuitoQuitar, idAsunto))
                ' When adding, the marked ids are used directly. When removing, delCircuito holds
                ' only the spool ids (or union ids at union level) found in idCircuitoQuitar, so
                ' items in other circuits are left alone.
                Select Case n
                    Case Nivel.Isometrico
                        ' Removing isometrics clears their spools in one call, and success counts
                        ' every marked isometric rather than the spools. Adding goes one isometric
                        ' at a time and counts each call that succeeds.
                        If idCircuito <= 0 Then
                            If CircuitoSpoolAsignacion.AsignarCircuitoTramos(delCircuito, 0, authId, False).Ok > 0 Then hechos = validos.Count
                        Else
                            For Each idIso In validos
                                If CircuitoSpoolAsignacion.AsignarCircuitoIsometrico(idIso, idCircuito, authId, False) Then hechos += 1
                            Next
                        End If
                    Case Nivel.Spool
                        hechos = CircuitoSpoolAsignacion.AsignarCircuitoTramos(delCircuito, idCircuito, authId, False).Ok
                    Case Else
                        ' Union ids are passed as invariant strings. On success, every id in
                        ' delCircuito is counted.
                        If CircuitoSpoolAsignacion.AsignarCircuitoUnionExcepcion(delCircuito.Select(Function(x) Num(x)), idCircuito, authId, False) Then hechos = delCircuito.Count
                End Select
            Else
                ' In union mode the level only picks which column of gstpr_wm_uniones selects the
                ' rows, so marking an isometric or a spool moves all of its live unions.
                Dim columna As String = If(n = Nivel.Isometrico, "id_isometrico", If(n = Nivel.Spool, "id_tramo", "id_union"))
                Dim cnl As New Conexion(Nothing)
                Try
                    If Not cnl.IsOpen() Then cnl.AbrirConexion(True)
                    ' When adding, id_circuito is set on every matching union. When removing, it
                    ' becomes NULL only where it still equals idCircuitoQuitar. @q is bound in
                    ' both cases.
                    Using cmd As New MySqlCommand("UPDATE gstpr_wm_uniones SET id_circuito = @c, e_crear = @e, f_crear = NOW() " &
                                                  "WHERE f_eliminar IS NULL AND " & columna & " IN (" & Lista(validos) & ")" & If(idCircuito > 0, "", " AND id_circuito = @q"), cnl.conexion)
                        cmd.Parameters.AddWithValue("@c", If(idCircuito > 0, CType(idCircuito, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@q", idCircuitoQuitar)
                        cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(authId), "sistema", authId.Trim()))
                        ' As soon as at least one row changes, the result counts the marked ids,
                        ' not the affected rows.
                        If cmd.ExecuteNonQuery() > 0 Then hechos = validos.Count
                    End Using
                Finally
                    cnl.CerrarConexion()
                End Try
            End If
        Catch ex As Exception
            ' A failure in either mode is shown to the user and reported as no change.
            MsgBox("No se pudo cambiar el alcance del circuito: " & ex.Message)
            Return ""
        End Try
        If hechos = 0 Then Return ""
        ' For example, adding 3 spools gives "3 spools añadidos al circuito". N0 adds the current
        ' culture's group separators.
        Return hechos.ToString("N0", CultureInfo.CurrentCulture) & " " & TituloNivel(n) &
               If(idCircuito > 0, " añadidos al circuito", " quitados del circuito")
    End Function

    ''' <summary>Modo SPOOL: spools (uniones en nivel Unión) de lo marcado que están en el circuito.</summary>
    Private Function IdsEnCircuito(n As Nivel, ids As List(Of Integer), idCircuito As Integer, idAsunto As Integer) As List(Of Integer)
        Dim r As New List(Of Integer)
        ' At union level the circuit filter receives the text "@q" instead of a number, so the
        ' bound parameter drives it. At isometric and spool level, the spools of circuit @q are
        ' matched by id_isometrico or id_tramo, which maps marked isometrics to their spools.
        Dim sql As String = If(n = Nivel.Union,
            "SELECT u.id_union " & CircuitoSpoolAsignacion.SqlFromUnionesConTramo(idAsunto, "trm") & "WHERE u.f_eliminar IS NULL AND u.id_union IN (" & Lista(ids) & ") AND " & CircuitoSpoolAsignacion.SqlFiltroUnionPorCircuito("@q", idAsunto, "trm"),
            "SELECT id_tramo FROM gstpr_wm_tramos WHERE f_eliminar IS NULL AND id_circuito = @q AND " & If(n = Nivel.Isometrico, "id_isometrico", "id_tramo") & " IN (" & Lista(ids) & ")")
        Dim cnl As New Conexion(Nothing)
        Try
            If Not cnl.IsOpen() Then cnl.AbrirConexion(True)
            Using cmd As New MySqlCommand(sql, cnl.conexion)
                cmd.Parameters.AddWithValue("@q", idCircuito)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        r.Add(Convert.ToInt32(rd(0)))
                    End While
                End Using
            End Using
        Finally
            cnl.CerrarConexion()
        End Try
        Return r
    End Function

End Module
