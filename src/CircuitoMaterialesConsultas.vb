Imports System.Globalization
Imports System.Text

''' <summary>
''' Constructores de sentencias SQL para el detalle por rol del circuito
''' (seguimiento de Materiales). Todos los agregados salen de la clave
''' necesario/servido del estimador, por las tablas portables DodoM.
''' Las uniones no entran aquí: Materiales solo conoce la clave.
''' </summary>
Public Module CircuitoMaterialesConsultas

    ''' <summary>
    ''' Estados agregados de cada referencia. Completo es suministrado del todo
    ''' o cerrado; parcial, servido en parte; pendiente, sin servir.
    ''' </summary>
    Public Const EstadoCompleto As String = "completo"
    Public Const EstadoParcial As String = "parcial"
    Public Const EstadoPendiente As String = "pendiente"

    ' Piezas de la clave necesario/servido.
    Private ReadOnly SqlNecesario As String = "IFNULL(g.cantidad, 0)"
    ''' <summary>
    ''' A key missing from a table counts as zero of that quantity.
    ''' </summary>
    Private ReadOnly SqlServido As String = "IFNULL(d.cantidad, 0)"

    ''' <summary>Título de un estado.</summary>
    Public Function TituloEstado(ByVal estado As String) As String
        ' Ignores case. Null or unknown shows all materials.
        Select Case If(estado, "").ToLowerInvariant()
            Case EstadoCompleto : Return "suministrados"
            Case EstadoParcial : Return "servidos a medias"
            Case EstadoPendiente : Return "sin servir"
            Case Else : Return "todos los materiales"
        End Select
    End Function

    ''' <summary>Recuentos de un circuito por estado, sobre la clave filtrada.</summary>
    Public Function SqlConteos(ByVal idCircuito As Integer, ByVal idAsunto As Integer) As String
        ' Counts keys. On an empty scope the sums are NULL, not 0.
        Return "SELECT COUNT(*) AS referencias, " &
               Cuenta(EstadoCompleto, "completos") & ", " &
               Cuenta(EstadoParcial, "parciales") & ", " &
               Cuenta(EstadoPendiente, "pendientes") &
               " FROM (SELECT " & SqlExprEstado() & " AS estado " & SqlFrom(idAsunto, idCircuito) & ") x"
    End Function

    Private Function Cuenta(ByVal estado As String, ByVal alias_ As String) As String
        Return "SUM(x.estado = " & Latin1(estado) & ") AS " & alias_
    End Function

    ''' <summary>
    ''' Líneas de la clave filtrada de un circuito, opcionalmente de un
    ''' estado y de un isométrico, ordenadas por isométrico, spool y material:
    ''' completo - se han servido todas las necesidades de la clave.
    ''' pendiente - sin servir nada.
    ''' parcial - servido en parte, queda por servir lo pendiente.
    ''' </summary>
    Public Function SqlLineas(ByVal idCircuito As Integer, ByVal idAsunto As Integer,
                              Optional ByVal estado As String = Nothing, Optional ByVal idIsometrico As Integer = 0) As String
        Dim sql As New StringBuilder()
        sql.AppendLine("SELECT k.id_material AS id_material,")
        sql.AppendLine("  k.id_isometrico AS id_isometrico,")
        sql.AppendLine("  k.id_spool AS id_tramo,")
        sql.AppendLine("  " & SqlColIsometrico() & " AS isometrico,")
        sql.AppendLine("  " & SqlColSpool() & " AS spool,")
        sql.AppendLine("  IFNULL(m.cod_material_cliente, '') AS material,")
        sql.AppendLine("  IFNULL(m.descripcion, '') AS descripcion,")
        sql.AppendLine("  IFNULL(m.tipo_pieza, '') AS tipo_pieza,")
        sql.AppendLine("  IFNULL(dia.diametro_pulgadas, '') AS diametro,")
        sql.AppendLine("  IFNULL(sch.`schedule`, '') AS sch,")
        ' Takes the unit from need and falls back to supply.
        sql.AppendLine("  IFNULL(COALESCE(g.unidad, d.unidad), '') AS ud,")
        sql.AppendLine("  ROUND(" & SqlNecesario & ", 2) AS necesario,")
        sql.AppendLine("  ROUND(" & SqlServido & ", 2) AS servido,")
        ' Pending never goes below zero: need 10 with 12 served gives 0, and need 10 with 4 served
        ' gives 6.
        sql.AppendLine("  ROUND(GREATEST(" & SqlNecesario & " - " & SqlServido & ", 0), 2) AS pendiente,")
        sql.AppendLine("  " & SqlExprEstado() & " AS estado")
        sql.AppendLine(SqlFrom(idAsunto, idCircuito))
        sql.AppendLine("LEFT JOIN gstpr_prod_list_material_cliente m ON m.id_material = k.id_material AND m.f_eliminar IS NULL")
        sql.AppendLine("LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = m.id_diametro")
        sql.AppendLine("LEFT JOIN gstpr_iso_schedule sch ON sch.id_schedule = m.id_schedule AND sch.f_eliminar IS NULL")
        ' Lets every optional filter start with AND.
        sql.AppendLine("WHERE 1 = 1")
        If idIsometrico > 0 Then
            sql.AppendLine("AND k.id_isometrico = " & idIsometrico.ToString(CultureInfo.InvariantCulture))
        End If
        If Not String.IsNullOrWhiteSpace(estado) Then
            ' The CASE is repeated because a SELECT alias cannot be used in WHERE. The state is
            ' trimmed and lower-cased, and an unknown value matches no line.
            sql.AppendLine("AND " & SqlExprEstado() & " = " & Latin1(estado.Trim().ToLowerInvariant()))
        End If
        sql.AppendLine("ORDER BY isometrico, spool, material")
        Return sql.ToString()
    End Function

    ''' <summary>
    ''' Clave filtrada de un circuito sobre las tablas portables del estimador,
    ''' a través de la unión del circuito: el spool es el de ubicación de la
    ''' unión; una fila sin spool entra por el isométrico de sus uniones en el
    ''' circuito.
    ''' </summary>
    Private Function SqlFrom(ByVal idAsunto As Integer, ByVal idCircuito As Integer) As String
        Dim asu As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim filtro As String = SqlFiltroAlcance("id_spool", "id_isometrico", idCircuito, idAsunto)
        ' UNION removes duplicates, so a key present in both tables gives one row, and a key found
        ' only in supply comes with need 0. The scope filter sits in parentheses because it
        ' contains OR.
        Return "FROM (SELECT id_asunto, id_isometrico, id_spool, id_material" &
               " FROM DodoM_cm_necesidad WHERE f_eliminar IS NULL AND id_asunto = " & asu & " AND (" & filtro & ")" &
               " UNION SELECT id_asunto, id_isometrico, id_spool, id_material" &
               " FROM DodoM_cm_disponibilidad WHERE f_eliminar IS NULL AND id_asunto = " & asu & " AND (" & filtro & ")) k " &
               Clave("DodoM_cm_necesidad", "g", " AND g.f_eliminar IS NULL") &
               Clave("DodoM_cm_disponibilidad", "d", " AND d.f_eliminar IS NULL") &
               Clave("DodoM_cm_cierre", "ci", "") &
               "LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = k.id_isometrico AND i.f_eliminar IS NULL" &
               " LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = k.id_spool AND t.f_eliminar IS NULL "
    End Function

    Private Function Clave(ByVal tabla As String, ByVal alias_ As String, ByVal extra As String) As String
        Return "LEFT JOIN " & tabla & " " & alias_ &
               " ON " & alias_ & ".id_asunto = k.id_asunto AND " & alias_ & ".id_isometrico = k.id_isometrico AND " & alias_ & ".id_spool = k.id_spool AND " & alias_ & ".id_material = k.id_material" & extra & " "
    End Function

    Private Function SqlColIsometrico() As String
        ' Id 0, or an isometric that is missing or deleted, shows «(sin asignar)».
        Return "IF(k.id_isometrico = 0, " & Latin1("(sin asignar)") & ", IFNULL(i.cod_isometrico, " & Latin1("(sin asignar)") & "))"
    End Function

    Private Function SqlColSpool() As String
        Return "IF(k.id_spool = 0, " & Latin1("(sin spool)") & ", IFNULL(t.cod_tramo, " & Latin1("(sin spool)") & "))"
    End Function

    ' Alcance de una fila de la clave sobre el circuito: por su ubicación de tramo
    ' o, sin tramo, por el isométrico de sus uniones.
    Private Function SqlFiltroAlcance(ByVal colSpool As String, ByVal colIso As String,
                                      ByVal idCircuito As Integer, ByVal idAsunto As Integer) As String
        ' A key with spool 0 enters only through an isometric that has joints in the circuit. A
        ' key with a spool enters only if that spool holds a joint of the circuit.
        Return colSpool & " IN (" & SqlIdsSpools(idCircuito, idAsunto) & ")" &
               " OR (" & colSpool & " = 0 AND " & colIso &
               " IN (" & SqlIdsIsometricos(idCircuito, idAsunto) & "))"
    End Function

    ' Spools de ubicación de las uniones del circuito (clave por tramo).
    Private Function SqlIdsSpools(ByVal idCircuito As Integer, ByVal idAsunto As Integer) As String
        ' Leaves out joints without a tramo, so keys with spool 0 never match this list.
        Return "SELECT DISTINCT u.id_tramo " & CircuitoSpoolAsignacion.SqlFromUnionesConTramo(idAsunto, "trm") &
               CircuitoDetalleConsultas.SqlWhereCircuito(idCircuito, idAsunto) & "AND IFNULL(u.id_tramo, 0) > 0"
    End Function

    ' Isométricos con uniones en el circuito (clave sin spool que las recoja).
    Private Function SqlIdsIsometricos(ByVal idCircuito As Integer, ByVal idAsunto As Integer) As String
        Return "SELECT DISTINCT u.id_isometrico " & CircuitoSpoolAsignacion.SqlFromUnionesConTramo(idAsunto, "trm") &
               CircuitoDetalleConsultas.SqlWhereCircuito(idCircuito, idAsunto)
    End Function

    ' Estado agregado de la referencia, con cierre administrativo antes que nada.
    Private Function SqlExprEstado() As String
        ' Closure wins over the quantities. Otherwise need 0 with anything served is complete.
        ' Need 10 with 10 served is complete, need 10 with 4 served is partial, and need 0 with 0
        ' served is pending.
        Return "CASE" &
               " WHEN ci.id_cierre IS NOT NULL THEN " & Latin1(EstadoCompleto) &
               " WHEN " & SqlNecesario & " <= 0 AND " & SqlServido & " > 0 THEN " & Latin1(EstadoCompleto) &
               " WHEN " & SqlNecesario & " > 0 AND " & SqlServido & " >= " & SqlNecesario & " THEN " & Latin1(EstadoCompleto) &
               " WHEN " & SqlServido & " > 0 THEN " & Latin1(EstadoParcial) &
               " ELSE " & Latin1(EstadoPendiente) & " END"
    End Function

    ' Literal de texto convertido a latin1 para compararlo con las columnas.
    Private Function Latin1(ByVal texto As String) As String
        ' Backslashes and quotes are escaped for a MySQL string literal.
        Return "CONVERT('" & texto.Replace("\", "\\").Replace("'", "''") & "' USING latin1)"
    End Function

End Module
