''' <summary>
''' Lógica de datos de la configuración de uniones: carga y guardado de cada
''' bloque (Generales, Elementos, Localización, cadena) y sus catálogos.
''' </summary>
Public Module PorcentajeEndConfigUnionesPersistencia

    ''' <summary>
    ''' Catalogue row built by CargarLista from the columns id, cod and, when the query returns it,
    ''' descripcion. ToString yields the code, so a list or picker bound to these items shows Cod; a
    ''' missing code becomes an empty string rather than Nothing.
    ''' </summary>
    Public Class ItemCat
        Public Property Id As Integer
        Public Property Cod As String
        Public Property Descripcion As String
        Public Overrides Function ToString() As String
            Return If(Cod, "")
        End Function
    End Class

    ''' <summary>
    ''' Juego de valores de la card Generales.
    ''' </summary>
    Public Class ValoresCaracteristicas
        ''' <summary>
        ''' Each nullable integer holds a catalogue id. On load, ToIntNull turns NULL, 0 or negative
        ''' database values into Nothing. On save, IntOrEmpty writes Nothing or any value ≤ 0 as an
        ''' empty string, so 0 and Nothing behave the same in both directions.
        ''' </summary>
        Public Property TipoUnion As Integer?
        Public Property ZonaTrabajo As Integer?
        Public Property Diametro As Integer?
        Public Property Schedule As Integer?
        Public Property Rating As Integer?
        Public Property Material As Integer?
        Public Property Especificacion As Integer?
        Public Property UnidadMedida As Integer?
        ''' <summary>
        ''' Unlike the integer fields, Peso keeps 0 as a real value. ToDecNull gives Nothing only
        ''' for NULL or text it cannot parse, and RellenarCampos writes Nothing as "" but writes 0
        ''' as "0".
        ''' </summary>
        Public Property Peso As Decimal?
        ''' <summary>
        ''' Free text rather than a catalogue id. On save, Nothing becomes "" and any other string,
        ''' including whitespace, is written as is.
        ''' </summary>
        Public Property TieIn As String
        Public Property UnionCritica As Integer?
        Public Property TipoConexion As Integer?
        Public Property NumPernos As Integer?
    End Class

    ''' <summary>Spool y circuito (Loc.) de una unión.</summary>
    Public Class SnapshotLocalizacion
        ''' <summary>
        ''' Filled by CargarSnapshotLocalizacion. IdUnion is set even when no row is found. IdTramo
        ''' and IdCircuito are Nothing when the stored id is missing or not positive.
        ''' </summary>
        Public Property IdUnion As Integer
        Public Property IdTramo As Integer?
        Public Property IdCircuito As Integer?
        ''' <summary>1 si el circuito sobrescribe el heredado del spool.</summary>
        Public Property CircuitoOverride As Boolean
        ''' <summary>
        ''' Display codes come from the joins and are never NULL in the query, because IFNULL turns
        ''' a missing match into an empty string.
        ''' </summary>
        Public Property CodTramo As String
        Public Property CodCircuito As String
    End Class

    ''' <summary>
    ''' Ok starts False and GuardarLocalizacion sets it to True only on the success paths. Mensaje
    ''' carries the user-facing text for every outcome, including the early returns.
    ''' </summary>
    Public Class ResultadoLocalizacion
        Public Property Ok As Boolean
        Public Property Mensaje As String
    End Class

    Public Class SnapshotGenerales
        ''' <summary>
        ''' Stays 0 when the union has no live Generales row, which lets a caller tell "no row yet"
        ''' apart from an existing one.
        ''' </summary>
        Public Property IdDatos As Integer
        Public Property IdUnion As Integer
        ''' <summary>
        ''' Created eagerly, so callers can read Valores without a null check; it remains
        ''' all-Nothing when no row is loaded.
        ''' </summary>
        Public Property Valores As New ValoresCaracteristicas()
    End Class

    ''' <summary>
    ''' Un extremo de elemento (Extremo 1 o Extremo 2): pieza, dimensiones,
    ''' colada y material. Unidad del snapshot y de la propagación de
    ''' uniones continuas.
    ''' </summary>
    Public Class ExtremoElemento
        ''' <summary>
        ''' All ids follow the same NULL/≤0 → Nothing rule as ValoresCaracteristicas.
        ''' RellenarExtremo writes these fields into the columns suffixed 1 or 2, depending on the
        ''' side.
        ''' </summary>
        Public Property Elemento As Integer?
        Public Property Diametro As Integer?
        Public Property Rating As Integer?
        Public Property Colada As Integer?
        Public Property Reduccion As Integer?
        Public Property Material As Integer?
        ''' <summary>manual / auto.</summary>
        Public Property OrigenMaterial As String
    End Class

    ''' <summary>Estado de ambos extremos + material base (a nivel unión).</summary>
    Public Class ValoresElementos
        ''' <summary>
        ''' Both ends are created empty, so a snapshot with no database row still yields two usable
        ''' ExtremoElemento objects. RellenarExtremo skips a side only if a caller replaces one of
        ''' them with Nothing.
        ''' </summary>
        Public Property Extremo1 As New ExtremoElemento()
        Public Property Extremo2 As New ExtremoElemento()
        ''' <summary>
        ''' Written only by a full GuardarElementos call (soloExtremoContinuo = 0); single-side
        ''' propagation leaves this column untouched.
        ''' </summary>
        Public Property MaterialBase As Integer?
    End Class

    Public Class SnapshotElementos
        Public Property IdDatos As Integer
        Public Property IdUnion As Integer
        Public Property Valores As New ValoresElementos()
    End Class

    ''' <summary>
    ''' Posición de una unión dentro de la cadena de su isométrico.
    ''' Las uniones van numeradas en el campo DodoM_wm_union_cadena.orden;
    ''' el vínculo cadena-isométrico es la tabla DodoM_wm_iso_cadena_cfg y el
    ''' sentido de ese vínculo (campo `sentido`) determina el orden de
    ''' los extremos: en sentido LR es Extremo 1 = extremo
    ''' izquierdo, Extremo 2 = extremo derecho.
    ''' </summary>
    Public Class InfoCadenaUnion
        ''' <summary>
        ''' The defaults of 1 and "LR" match the fallbacks ObtenerInfoCadena applies when the chain
        ''' row or its config is missing. IdUnionAnterior and IdUnionSiguiente stay 0 when there is
        ''' no neighbour at orden − 1 or orden + 1.
        ''' </summary>
        Public Property IdIsometrico As Integer
        Public Property IdCadena As Integer = 1
        Public Property Orden As Integer
        Public Property Sentido As String = "LR"
        Public Property IdUnionAnterior As Integer
        Public Property IdUnionSiguiente As Integer
    End Class

    ''' <summary>Material de la tabla de materiales del asunto, con su tipo
    ''' de pieza, su Ø y su atributo de spool.</summary>
    Public Class MaterialCandidato
        Inherits ItemCat
        ''' <summary>
        ''' Both ids are 0 when the SQL found no mapping: for IdTipoPieza, no
        ''' DodoM_wm_tipo_pieza_elemento row matches the trimmed tipo_pieza text; for IdDiametro,
        ''' the material has no diameter.
        ''' </summary>
        Public Property IdTipoPieza As Integer
        Public Property IdDiametro As Integer
        ''' <summary>true si el material está en el spool de la unión.</summary>
        Public Property DelSpool As Boolean
    End Class

    ''' <summary>
    ''' Candidatos de material para una unión, con la clave de filtro
    ''' isométrico/spool de la unión.
    ''' </summary>
    Public Class CandidatosMaterial
        ''' <summary>{id_isometrico}/{id_spool_union} de la unión.</summary>
        Public Property Clave As String = ""
        ''' <summary>
        ''' Stays empty, and Clave stays "", when the union has no live needs rows in its isometric.
        ''' </summary>
        Public Property Items As New List(Of MaterialCandidato)
    End Class

    ''' <summary>Resultado de sp_wm_material_extremo_asignar (simular / asignar / deshacer).</summary>
    Public Class ResumenMaterialExtremo
        ''' <summary>
        ''' Echoes the normalised action actually sent to the procedure ("simular", "asignar" or
        ''' "deshacer"), not the raw text the caller passed.
        ''' </summary>
        Public Property Accion As String = ""
        Public Property Extremo1 As Integer
        Public Property Extremo2 As Integer
        Public Property PorSpool As Integer
        Public Property PorIsometrico As Integer
        ''' <summary>
        ''' Derived total of both ends, for example Extremo1 = 3 and Extremo2 = 5 give 8. PorSpool
        ''' and PorIsometrico are not part of this sum.
        ''' </summary>
        Public ReadOnly Property Extremos As Integer
            Get
                Return Extremo1 + Extremo2
            End Get
        End Property
    End Class

    ''' <summary>Campos de caracterización del bloque Generales.</summary>
    Public Function CamposParidadGestion() As List(Of String)
        ' The 13 names match the keys RellenarCampos recognises. Passing this whole list as campos
        ' to Guardar therefore writes every Generales field for each union, while passing a subset
        ' leaves the other columns untouched.
        Return New List(Of String) From {
            "tipo_union", "zona_trabajo", "diametro", "schedule", "rating", "material",
            "union_critica", "tipo_conexion", "tie_in", "num_pernos", "peso", "unidad_medida",
            "cod_especificacion"
        }
    End Function

    ''' <summary>
    ''' The id is formatted with the invariant culture so the SQL literal has no group separators.
    ''' `schedule` is quoted with backticks so MySQL reads it as a column name. LIMIT 1 has no ORDER
    ''' BY, so if a union has several live rows, the database decides which one comes back.
    ''' </summary>
    Public Function SqlCargarGenerales(idUnion As Integer) As String
        Return "SELECT id_datos_caracteristicas_union, id_union,
        tipo_union, zona_trabajo, diametro, `schedule`, rating, material,
        cod_especificacion, unidad_medida, peso, tie_in,
        union_critica, tipo_conexion, num_pernos
 FROM gstpr_wm_datos_caracteristicas_union_generales
 WHERE f_eliminar IS NULL
   AND id_union = " & idUnion.ToString(Globalization.CultureInfo.InvariantCulture) & "
 LIMIT 1"
    End Function

    ''' <summary>
    ''' Returns a snapshot with only IdUnion set (IdDatos 0, all values Nothing) when funciones is
    ''' missing, the id is ≤ 0 or no live row exists. Callers can use IdDatos &gt; 0 to tell whether
    ''' a row was loaded.
    ''' </summary>
    Public Function CargarSnapshot(funciones As Funciones, idUnion As Integer) As SnapshotGenerales
        Dim s As New SnapshotGenerales With {.IdUnion = idUnion}
        If funciones Is Nothing OrElse idUnion <= 0 Then Return s
        Dim dt = funciones.Consulta_datatable(SqlCargarGenerales(idUnion))
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return s
        Dim r = dt.Rows(0)
        s.IdDatos = ToInt(r("id_datos_caracteristicas_union"))
        s.Valores.TipoUnion = ToIntNull(r("tipo_union"))
        s.Valores.ZonaTrabajo = ToIntNull(r("zona_trabajo"))
        s.Valores.Diametro = ToIntNull(r("diametro"))
        s.Valores.Schedule = ToIntNull(r("schedule"))
        s.Valores.Rating = ToIntNull(r("rating"))
        s.Valores.Material = ToIntNull(r("material"))
        s.Valores.Especificacion = ToIntNull(r("cod_especificacion"))
        s.Valores.UnidadMedida = ToIntNull(r("unidad_medida"))
        s.Valores.Peso = ToDecNull(r("peso"))
        ' tie_in is read as raw text: NULL leaves TieIn as Nothing, while an empty string in the
        ' column is kept as "".
        If r("tie_in") IsNot Nothing AndAlso Not IsDBNull(r("tie_in")) Then _
            s.Valores.TieIn = Convert.ToString(r("tie_in"), Globalization.CultureInfo.InvariantCulture)
        s.Valores.UnionCritica = ToIntNull(r("union_critica"))
        s.Valores.TipoConexion = ToIntNull(r("tipo_conexion"))
        s.Valores.NumPernos = ToIntNull(r("num_pernos"))
        Return s
    End Function

    ''' <summary>
    ''' INSERT/UPDATE del bloque Generales (filtra por id_union, no por
    ''' id_datos_caracteristicas_union). Solo toca los campos listados; el
    ''' resto queda intacto. Acepta una lista de uniones.
    ''' </summary>
    Public Function Guardar(funciones As Funciones,
                            authId As String,
                            idsUnion As IList(Of Integer),
                            valores As ValoresCaracteristicas,
                            campos As ICollection(Of String)) As Integer
        ' A missing helper, an empty id list, missing values or an empty campos collection all
        ' return 0 before any query runs.
        If funciones Is Nothing OrElse idsUnion Is Nothing OrElse idsUnion.Count = 0 Then Return 0
        If valores Is Nothing OrElse campos Is Nothing OrElse campos.Count = 0 Then Return 0

        ' Non-positive ids are dropped and duplicates removed, so {5, 0, 5, 7} becomes {5, 7}, and
        ' idsStr is "5,7" for the IN list.
        Dim ids = idsUnion.Where(Function(id) id > 0).Distinct().ToList()
        If ids.Count = 0 Then Return 0
        Dim idsStr = String.Join(",", ids.Select(Function(id) id.ToString(Globalization.CultureInfo.InvariantCulture)))

        ' A single query finds which unions already have a live Generales row. This decides, per
        ' union, between updating by its row id and inserting a new row.
        Dim dtExist As DataTable = funciones.Consulta_datatable(
            "SELECT id_datos_caracteristicas_union, id_union
 FROM gstpr_wm_datos_caracteristicas_union_generales
 WHERE f_eliminar IS NULL AND id_union IN (" & idsStr & ")")
        Dim mapaUnionId As New Dictionary(Of Integer, Integer)
        If dtExist IsNot Nothing Then
            For Each r As DataRow In dtExist.Rows
                Dim idUnion = ToInt(r("id_union"))
                Dim idDatos = ToInt(r("id_datos_caracteristicas_union"))
                ' Only the first row seen for each union is kept, so a union with several live
                ' rows is updated through one of them only.
                If idUnion > 0 AndAlso idDatos > 0 AndAlso Not mapaUnionId.ContainsKey(idUnion) Then
                    mapaUnionId(idUnion) = idDatos
                End If
            Next
        End If

        Dim conDatos = New List(Of Hashtable)
        Dim sinDatos = New List(Of Hashtable)
        ' A non-numeric or missing authId gives 0. One timestamp string is shared by every row of
        ' the batch, so all inserts in one call carry the same f_crear.
        Dim authNum As Integer = AuthAsInt(authId)
        Dim ahora As String = Format(Now, "yyyy-MM-dd HH:mm:ss")
        For Each idUnion In ids
            Dim h As New Hashtable
            ' A fresh hashtable per union holds only the fields named in campos. Keys that are
            ' absent leave those columns out of the statement.
            RellenarCampos(h, valores, campos)
            ' The hashtable is empty when campos holds no recognised name. In that case the union
            ' is skipped, and a call where every name is unrecognised writes nothing and returns
            ' 0.
            If h.Count = 0 Then Continue For
            ' Existing rows are addressed by id_datos_caracteristicas_union, the key column passed
            ' to the update helper. Only new rows get id_union plus the creation audit fields
            ' e_crear and f_crear.
            If mapaUnionId.ContainsKey(idUnion) Then
                h("id_datos_caracteristicas_union") = mapaUnionId(idUnion)
                conDatos.Add(h)
            Else
                h("id_union") = idUnion
                h("e_crear") = authNum
                h("f_crear") = ahora
                sinDatos.Add(h)
            End If
        Next

        ' Número de filas afectadas (actualizadas + insertadas).
        Dim afectadas As Integer = 0
        If conDatos.Count > 0 Then
            ' The total is the sum of whatever counts the two helpers return: updates go in one
            ' batch call and inserts in another.
            afectadas += funciones.update_insert_select_multiple_tabla(conDatos,
                            "gstpr_wm_datos_caracteristicas_union_generales",
                            "id_datos_caracteristicas_union")
        End If
        If sinDatos.Count > 0 Then
            afectadas += funciones.insert_multiple_tabla(sinDatos,
                          "gstpr_wm_datos_caracteristicas_union_generales")
        End If
        Return afectadas
    End Function

    ''' <summary>
    ''' Each field enters the hashtable only when its column name is in campos, compared
    ''' case-insensitively. Integer ids pass through IntOrEmpty, so a selected field with Nothing or
    ''' 0 is written as "" instead of being left out.
    ''' </summary>
    Private Sub RellenarCampos(h As Hashtable, v As ValoresCaracteristicas, campos As ICollection(Of String))
        If Tiene(campos, "tipo_union") Then h("tipo_union") = IntOrEmpty(v.TipoUnion)
        If Tiene(campos, "zona_trabajo") Then h("zona_trabajo") = IntOrEmpty(v.ZonaTrabajo)
        If Tiene(campos, "diametro") Then h("diametro") = IntOrEmpty(v.Diametro)
        If Tiene(campos, "schedule") Then h("schedule") = IntOrEmpty(v.Schedule)
        If Tiene(campos, "rating") Then h("rating") = IntOrEmpty(v.Rating)
        If Tiene(campos, "material") Then h("material") = IntOrEmpty(v.Material)
        If Tiene(campos, "cod_especificacion") Then h("cod_especificacion") = IntOrEmpty(v.Especificacion)
        If Tiene(campos, "unidad_medida") Then h("unidad_medida") = IntOrEmpty(v.UnidadMedida)
        ' Formatting with the invariant culture gives a dot decimal separator whatever the thread
        ' culture is, for example 12.5 → "12.5".
        If Tiene(campos, "peso") Then h("peso") = If(v.Peso.HasValue, v.Peso.Value.ToString(Globalization.CultureInfo.InvariantCulture), "")
        If Tiene(campos, "tie_in") Then h("tie_in") = If(v.TieIn, "")
        If Tiene(campos, "union_critica") Then h("union_critica") = IntOrEmpty(v.UnionCritica)
        If Tiene(campos, "tipo_conexion") Then h("tipo_conexion") = IntOrEmpty(v.TipoConexion)
        If Tiene(campos, "num_pernos") Then h("num_pernos") = IntOrEmpty(v.NumPernos)
    End Sub

    ''' <summary>
    ''' Linear, case-insensitive scan, so "TIPO_UNION" in campos matches "tipo_union". A Nothing
    ''' entry in campos never matches.
    ''' </summary>
    Private Function Tiene(campos As ICollection(Of String), nombre As String) As Boolean
        For Each s In campos
            If String.Equals(s, nombre, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Boxes the value as Object so the hashtable can hold either an Integer or "". For example, 7
    ''' → 7, while 0, −3 and Nothing all → "".
    ''' </summary>
    Private Function IntOrEmpty(v As Integer?) As Object
        Return If(v.HasValue AndAlso v.Value > 0, CType(v.Value, Object), "")
    End Function

    ' ====================================================================
    ' Catálogos. Devuelven ItemCat (Id, Cod).
    ' Los de grupo TU filtran por el grupo del asunto.
    ' ====================================================================

    Private Function GrupoTuSql(idAsunto As Integer) As String
        ' When the asunto has no TU group, "-1" is used, so the catalogue queries then match only
        ' rows whose id_grupo_tu is -1.
        Dim g = PorcentajeEndAsuntoConsultas.ObtenerIdGrupoTuAsunto(idAsunto)
        Return If(g.HasValue, g.Value.ToString(Globalization.CultureInfo.InvariantCulture), "-1")
    End Function

    ''' <summary>
    ''' Every query passed here must alias its columns as id and cod; descripcion is optional. Any
    ''' exception is caught, and the list is returned with the items added before the failure, which
    ''' is empty if the query itself failed.
    ''' </summary>
    Private Function CargarLista(funciones As Funciones, sql As String) As List(Of ItemCat)
        Dim lista As New List(Of ItemCat)
        If funciones Is Nothing Then Return lista
        Try
            Dim dt = funciones.Consulta_datatable(sql)
            If dt Is Nothing Then Return lista
            ' The column is checked once, so catalogues without a descripcion column produce items
            ' whose Descripcion is Nothing instead of failing on the column access.
            Dim conDescripcion As Boolean = dt.Columns.Contains("descripcion")
            For Each r As DataRow In dt.Rows
                lista.Add(New ItemCat With {
                    .Id = ToInt(r("id")),
                    .Cod = Convert.ToString(r("cod"), Globalization.CultureInfo.InvariantCulture),
                    .Descripcion = If(conDescripcion, Convert.ToString(r("descripcion"), Globalization.CultureInfo.InvariantCulture), Nothing)
                })
            Next
        Catch
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Types of union limited to the asunto's TU group and ordered by their code text.
    ''' </summary>
    Public Function CargarCatalogoTipoUnion(funciones As Funciones, idAsunto As Integer) As List(Of ItemCat)
        Dim g As String = GrupoTuSql(idAsunto)
        Return CargarLista(funciones,
            "SELECT id_tipo_union AS id, tipo_union AS cod
 FROM gstpr_iso_tipo_union
 WHERE id_grupo_tu = " & g & "
 ORDER BY tipo_union")
    End Function

    ''' <summary>
    ''' Only ubicaciones with tipo_ubicacion = 1 in the asunto's TU group are offered as work zones.
    ''' </summary>
    Public Function CargarCatalogoZona(funciones As Funciones, idAsunto As Integer) As List(Of ItemCat)
        Dim g As String = GrupoTuSql(idAsunto)
        Return CargarLista(funciones,
            "SELECT id_ubicacion AS id, cod_ubicacion AS cod
 FROM gstpr_wm_ubicacion
 WHERE tipo_ubicacion = 1 AND id_grupo_tu = " & g & "
 ORDER BY cod_ubicacion")
    End Function

    ''' <summary>
    ''' The diameter is cast to CHAR for display but sorted as DECIMAL, so "2" comes before "10"; a
    ''' text sort would put "10" first.
    ''' </summary>
    Public Function CargarCatalogoDiametro(funciones As Funciones) As List(Of ItemCat)
        Return CargarLista(funciones,
            "SELECT id_diametro AS id, CAST(diametro_pulgadas AS CHAR) AS cod
 FROM gstpr_iso_diametros
 ORDER BY CAST(diametro_pulgadas AS DECIMAL(10,4))")
    End Function

    ''' <summary>
    ''' Unlike the type-of-union and material catalogues, this one also drops soft-deleted rows
    ''' (f_eliminar IS NULL).
    ''' </summary>
    Public Function CargarCatalogoSchedule(funciones As Funciones, idAsunto As Integer) As List(Of ItemCat)
        Dim g As String = GrupoTuSql(idAsunto)
        Return CargarLista(funciones,
            "SELECT id_schedule AS id, schedule AS cod
 FROM gstpr_iso_schedule
 WHERE f_eliminar IS NULL AND id_grupo_tu = " & g & "
 ORDER BY schedule")
    End Function

    Public Function CargarCatalogoRating(funciones As Funciones) As List(Of ItemCat)
        Return CargarLista(funciones,
            "SELECT id_rating AS id, rating AS cod
 FROM gstpr_iso_rating
 ORDER BY rating")
    End Function

    ''' <summary>
    ''' Materials come from the asunto's TU group and include rows whatever their f_eliminar value,
    ''' because the query does not filter on it.
    ''' </summary>
    Public Function CargarCatalogoMaterial(funciones As Funciones, idAsunto As Integer) As List(Of ItemCat)
        Dim g As String = GrupoTuSql(idAsunto)
        Return CargarLista(funciones,
            "SELECT id_material AS id, material AS cod
 FROM gstpr_iso_material
 WHERE id_grupo_tu = " & g & "
 ORDER BY material")
    End Function

    ''' <summary>
    ''' The id stored in ValoresCaracteristicas.Especificacion and in the cod_especificacion column
    ''' is this catalogue's id_especificacion.
    ''' </summary>
    Public Function CargarCatalogoEspecificacion(funciones As Funciones, idAsunto As Integer) As List(Of ItemCat)
        Dim g As String = GrupoTuSql(idAsunto)
        Return CargarLista(funciones,
            "SELECT id_especificacion AS id, cod_especificacion AS cod
 FROM gstpr_wm_uniones_especificacion
 WHERE id_grupo_tu = " & g & "
 ORDER BY cod_especificacion")
    End Function

    ''' <summary>
    ''' Global list of units, with no group filter; TextoValidacionIncompleto compares the selected
    ''' id against UM_MM.
    ''' </summary>
    Public Function CargarCatalogoUnidadMedida(funciones As Funciones) As List(Of ItemCat)
        Return CargarLista(funciones,
            "SELECT id_unidad_media AS id, unidad_medida AS cod
 FROM gstpr_wm_unidades_medida
 ORDER BY unidad_medida")
    End Function

    Public Function CargarCatalogoUnionCritica(funciones As Funciones) As List(Of ItemCat)
        Return CargarLista(funciones,
            "SELECT id_union_critica AS id, union_critica AS cod
 FROM gstpr_iso_union_critica
 ORDER BY union_critica")
    End Function

    Public Function CargarCatalogoTipoConexion(funciones As Funciones) As List(Of ItemCat)
        Return CargarLista(funciones,
            "SELECT id_tipo_conexion_union AS id, tipo_conexion_union AS cod
 FROM gstpr_iso_tipo_conexion_union
 ORDER BY tipo_conexion_union")
    End Function

    Public Function CargarCatalogoNumPernos(funciones As Funciones) As List(Of ItemCat)
        ' MySQL's CAST to UNSIGNED takes the leading digits of each code, so "4", "8", "12" sort
        ' numerically. Codes with no leading digits cast to 0 and are then ordered among
        ' themselves by their text.
        Return CargarLista(funciones,
            "SELECT id_n_pernos AS id, cod_n_pernos AS cod
 FROM gstpr_wm_numero_pernos
 ORDER BY CAST(cod_n_pernos AS UNSIGNED), cod_n_pernos")
    End Function

    ''' <summary>
    ''' Catálogo de tramos (spools) del isométrico de la unión.
    ''' </summary>
    Public Function CargarCatalogoTramosIso(funciones As Funciones, idIsometrico As Integer) As List(Of ItemCat)
        ' A non-positive isometric returns an empty list without running any query; only live
        ' spools of that isometric are listed.
        If idIsometrico <= 0 Then Return New List(Of ItemCat)()
        Return CargarLista(funciones,
            "SELECT id_tramo AS id, cod_tramo AS cod
 FROM gstpr_wm_tramos
 WHERE f_eliminar IS NULL AND id_isometrico = " & idIsometrico.ToString(Globalization.CultureInfo.InvariantCulture) & "
 ORDER BY cod_tramo")
    End Function

    ''' <summary>
    ''' Catálogo de circuitos del asunto.
    ''' </summary>
    Public Function CargarCatalogoCircuitosAsunto(funciones As Funciones, idAsunto As Integer) As List(Of ItemCat)
        If idAsunto <= 0 Then Return New List(Of ItemCat)()
        ' The label is nomenclatura + "_rev" + revision ordinal, e.g. "C1" and "2" → "C1_rev2".
        ' When that trims to empty, it falls back to cod_circuito and then to the id as text.
        ' Every branch is converted to latin1 so the expression has one character set. Because of
        ' the LEFT JOIN, a circuit with several live revisions appears once per revision.
        Return CargarLista(funciones,
            "SELECT c.id_circuito AS id,
        IFNULL(
          NULLIF(TRIM(CONVERT(CONCAT_WS('_rev', CONVERT(c.nomenclatura USING latin1), CONVERT(IFNULL(r.ordinal,'') USING latin1)) USING latin1)), CONVERT('' USING latin1)),
          IFNULL(CONVERT(c.cod_circuito USING latin1), CONVERT(CAST(c.id_circuito AS CHAR) USING latin1))
        ) AS cod
 FROM gstpr_wm_circuitos AS c
 LEFT JOIN DodoM_circuitos_revisiones AS r ON r.id_circuito = c.id_circuito AND r.f_eliminar IS NULL
 WHERE c.f_eliminar IS NULL AND c.id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & "
 ORDER BY c.cod_circuito")
    End Function

    ''' <summary>
    ''' The circuit join is built by CircuitoSpoolAsignacion.SqlJoinCircuitosDesdeUnion with the
    ''' aliases "ct" and "trm_loc". The SELECT reads ct.cod_circuito, so that join must expose the
    ''' alias ct. Any failure is caught and the snapshot is returned with whatever was filled before
    ''' it.
    ''' </summary>
    Public Function CargarSnapshotLocalizacion(funciones As Funciones, idAsunto As Integer, idUnion As Integer) As SnapshotLocalizacion
        Dim s As New SnapshotLocalizacion With {.IdUnion = idUnion}
        If funciones Is Nothing OrElse idUnion <= 0 Then Return s
        Dim sql As String =
            "SELECT u.id_tramo, u.id_circuito, IFNULL(u.circuito_override, 0) AS circuito_override,
        IFNULL(CONVERT(tr.cod_tramo USING latin1), CONVERT('' USING latin1)) AS cod_tramo,
        IFNULL(CONVERT(ct.cod_circuito USING latin1), CONVERT('' USING latin1)) AS cod_circuito
 FROM gstpr_wm_uniones u
 LEFT JOIN gstpr_wm_tramos tr ON tr.id_tramo = u.id_tramo AND tr.f_eliminar IS NULL
 " & CircuitoSpoolAsignacion.SqlJoinCircuitosDesdeUnion(idAsunto, "ct", "trm_loc") & "
 WHERE u.f_eliminar IS NULL AND u.id_union = " & idUnion.ToString(Globalization.CultureInfo.InvariantCulture) & "
 LIMIT 1"
        Try
            Dim dt As DataTable = funciones.Consulta_datatable(sql)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return s
            Dim r As DataRow = dt.Rows(0)
            s.IdTramo = ToIntNull(r("id_tramo"))
            s.IdCircuito = ToIntNull(r("id_circuito"))
            ' A NULL override is read as 0 by the SQL, so the flag is True only when the stored
            ' value is exactly 1.
            s.CircuitoOverride = (ToInt(r("circuito_override")) = 1)
            s.CodTramo = Convert.ToString(r("cod_tramo"), Globalization.CultureInfo.InvariantCulture)
            s.CodCircuito = Convert.ToString(r("cod_circuito"), Globalization.CultureInfo.InvariantCulture)
            If String.IsNullOrWhiteSpace(s.CodCircuito) AndAlso dt.Columns.Contains("cod_circuito") Then
                s.CodCircuito = Convert.ToString(r("cod_circuito"), Globalization.CultureInfo.InvariantCulture)
            End If
        Catch
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Guarda Spool y/o Circuito de Loc. para uniones en lote.
    ''' aplicarTramo / aplicarCircuito controlan si se toca cada campo.
    ''' En modo spool el spool gobierna el circuito: el
    ''' circuito se hereda (salvo override). circuito_override indica sobrescritura.
    ''' </summary>
    Public Function GuardarLocalizacion(funciones As Funciones,
                                        authId As String,
                                        idAsunto As Integer,
                                        idsUnion As IList(Of Integer),
                                        idTramo As Integer?,
                                        idCircuito As Integer?,
                                        aplicarTramo As Boolean,
                                        aplicarCircuito As Boolean) As ResultadoLocalizacion
        ' Runs the spool step first and the circuit step second. In spool mode, the check for
        ' unions without a spool and the circuit inheritance therefore see any spool written
        ' earlier in the same call.
        Dim res As New ResultadoLocalizacion()
        If funciones Is Nothing OrElse idsUnion Is Nothing OrElse idsUnion.Count = 0 Then
            res.Mensaje = "Sin uniones."
            Return res
        End If
        ' With both flags off, nothing is written and Ok stays False.
        If Not aplicarTramo AndAlso Not aplicarCircuito Then
            res.Mensaje = "Nada que guardar en localización."
            Return res
        End If

        Dim ids As List(Of Integer) = idsUnion.Where(Function(id) id > 0).Distinct().ToList()
        If ids.Count = 0 Then
            res.Mensaje = "Sin uniones válidas."
            Return res
        End If
        Dim idsTexto As List(Of String) = ids.Select(Function(id) id.ToString(Globalization.CultureInfo.InvariantCulture)).ToList()
        Dim idsStr As String = String.Join(",", idsTexto)
        ' The asunto's mode is read once; it selects both the inheritance after a spool change and
        ' which branch the circuit step takes.
        Dim esSpool As Boolean = CircuitoSpoolAsignacion.EsModoSpool(idAsunto)

        Try
            If aplicarTramo Then
                ' A Nothing or 0 spool id is written as "", and the same 0 is passed to the
                ' inheritance and recalculation calls.
                Dim idTramoOk As Integer = If(idTramo, 0)
                ' Only unions that exist and are not deleted get a row in conDatos. Requested ids
                ' that are not found are skipped without a message unless none are found at all.
                Dim dtTr As DataTable = funciones.Consulta_datatable(
                    "SELECT id_union, id_tramo FROM gstpr_wm_uniones WHERE f_eliminar IS NULL AND id_union IN (" & idsStr & ")")
                Dim tramoAntes As New Dictionary(Of String, Integer)
                Dim conDatos As New List(Of Hashtable)
                Dim ahora As String = Format(Now, "yyyy-MM-dd HH:mm:ss")
                Dim authNum As Integer = AuthAsInt(authId)
                If dtTr IsNot Nothing Then
                    For Each r As DataRow In dtTr.Rows
                        Dim idu As Integer = ToInt(r("id_union"))
                        Dim tAnt As Integer = ToInt(r("id_tramo"))
                        ' Records the previous spool per union, keyed by the id as text, and only
                        ' when it was positive. SpoolEtapasRecalc receives this map to know what
                        ' each union moved from.
                        If tAnt > 0 Then tramoAntes(idu.ToString(Globalization.CultureInfo.InvariantCulture)) = tAnt
                        Dim h As New Hashtable From {
                            {"id_union", idu},
                            {"id_tramo", If(idTramoOk > 0, CType(idTramoOk, Object), "")},
                            {"e_crear", authNum},
                            {"f_crear", ahora}
                        }
                        conDatos.Add(h)
                    Next
                End If
                If conDatos.Count = 0 Then
                    res.Mensaje = "No se encontraron uniones para actualizar spool."
                    Return res
                End If
                ' A zero result from the helper is treated as failure. The method then returns
                ' before circuit inheritance, the stage recalculation and the circuit step.
                If funciones.update_insert_select_multiple_tabla(conDatos, "gstpr_wm_uniones", "id_union") = 0 Then
                    res.Mensaje = "Error al guardar spool."
                    Return res
                End If
                ' Circuit inheritance from the new spool runs only in spool mode, while the stage
                ' recalculation runs in both modes.
                If esSpool Then
                    CircuitoSpoolAsignacion.HeredarCircuitoAlCambiarTramo(idsTexto, idTramoOk, authId)
                End If
                ' Cascada: recálculo de etapas por cambio de spool.
                SpoolEtapasRecalc.RecalcularPorCambioSpool(idsTexto, tramoAntes, idTramoOk, authId)
            End If

            If aplicarCircuito Then
                Dim idCircOk As Integer = If(idCircuito, 0)
                If esSpool Then
                    ' A single union without a spool blocks the circuit step for the whole batch.
                    ' Any spool change made earlier in this call has already been written at this
                    ' point.
                    Dim sinS = CircuitoSpoolAsignacion.ContarUnionesSinSpool(idsTexto)
                    If sinS > 0 Then
                        res.Mensaje = "En modo SPOOL no puede asignar circuito a uniones sin spool (" & sinS.ToString(Globalization.CultureInfo.InvariantCulture) & "). Asigne primero el spool."
                        Return res
                    End If
                    ' In spool mode, a missing or 0 circuit means "go back to the circuit
                    ' inherited from the spool", not "clear the circuit".
                    If idCircOk <= 0 Then
                        ' Both spool-mode outcomes return straight away, so the shared success
                        ' lines at the end run only for the non-spool circuit path or a spool-only
                        ' save.
                        If CircuitoSpoolAsignacion.RestaurarCircuitoHeredado(idsTexto, authId, True) Then
                            res.Ok = True : res.Mensaje = "Localización guardada." : Return res
                        Else
                            res.Mensaje = "Error al restaurar circuito heredado del spool."
                            Return res
                        End If
                    Else
                        If CircuitoSpoolAsignacion.AsignarCircuitoUnionExcepcion(idsTexto, idCircOk, authId, True) Then
                            res.Ok = True : res.Mensaje = "Localización guardada." : Return res
                        Else
                            res.Mensaje = "Error al asignar circuito (excepción)."
                            Return res
                        End If
                    End If
                Else
                    ' The non-spool path writes id_circuito for every filtered id directly,
                    ' without first querying which unions exist as the spool step does. A 0
                    ' circuit is written as "".
                    Dim conDatos As New List(Of Hashtable)
                    Dim ahora As String = Format(Now, "yyyy-MM-dd HH:mm:ss")
                    Dim authNum As Integer = AuthAsInt(authId)
                    For Each idu In ids
                        Dim hc As New Hashtable From {
                            {"id_union", idu},
                            {"id_circuito", If(idCircOk > 0, CType(idCircOk, Object), "")},
                            {"e_crear", authNum},
                            {"f_crear", ahora}
                        }
                        conDatos.Add(hc)
                    Next
                    If funciones.update_insert_select_multiple_tabla(conDatos, "gstpr_wm_uniones", "id_union") = 0 Then
                        res.Mensaje = "Error al guardar circuito."
                        Return res
                    End If
                End If
            End If

            res.Ok = True
            res.Mensaje = "Localización guardada."
        Catch ex As Exception
            ' Any exception from the steps above, including exceptions raised inside the helper
            ' classes, ends here with Ok False and the exception text in Mensaje.
            res.Mensaje = "Error localización: " & ex.Message
        End Try
        Return res
    End Function

    ''' <summary>Texto de validación: OK o la lista de datos que faltan por completar.</summary>
    Public Function TextoValidacionIncompleto(v As ValoresCaracteristicas) As String
        ' Missing items are appended in a fixed order: zona, material, Ø, Sch, rating, peso, UM,
        ' TU. For example, values complete except ZonaTrabajo give "INCOMPLETO: zona", and a
        ' Nothing argument gives "SIN_DATOS".
        If v Is Nothing Then Return "SIN_DATOS"
        Dim faltan As New List(Of String)
        If Not v.ZonaTrabajo.HasValue OrElse v.ZonaTrabajo.Value <= 0 Then faltan.Add("zona")
        If Not v.Material.HasValue OrElse v.Material.Value <= 0 Then faltan.Add("material")
        ' Both constants equal 6 but are compared against different fields: WOL against TipoUnion
        ' and UM_MM against UnidadMedida.
        Const WOL = 6
        Const UM_MM = 6
        Dim tu As Integer = If(v.TipoUnion, 0)
        Dim um As Integer = If(v.UnidadMedida, 0)
        If Not v.Diametro.HasValue OrElse v.Diametro.Value <= 0 Then
            ' The diameter may be missing only when both the type of union equals WOL and the unit
            ' equals UM_MM; if either differs, "Ø" is reported.
            If tu <> WOL OrElse um <> UM_MM Then faltan.Add("Ø")
        End If
        If Not v.Schedule.HasValue OrElse v.Schedule.Value <= 0 Then
            If Not BridasParAprieteConsultas.EsTipoUnionExentoSchedule(tu) Then faltan.Add("Sch")
        End If
        If Not v.Rating.HasValue OrElse v.Rating.Value <= 0 Then
            ' Rating is required only for type-of-union codes 8, 9, 13 or 14 combined with the
            ' UM_MM unit; in every other case a missing rating is accepted.
            If {8, 9, 13, 14}.Contains(tu) AndAlso um = UM_MM Then faltan.Add("rating")
        End If
        ' Only a Nothing weight counts as missing, so 0 passes. The check applies only when the
        ' type of union equals WOL.
        If Not v.Peso.HasValue AndAlso tu = WOL Then faltan.Add("peso")
        If Not v.UnidadMedida.HasValue OrElse v.UnidadMedida.Value <= 0 Then
            If tu = WOL Then faltan.Add("UM")
        End If
        If Not v.TipoUnion.HasValue OrElse v.TipoUnion.Value <= 0 Then faltan.Add("TU")
        If faltan.Count = 0 Then Return "OK"
        Return "INCOMPLETO: " & String.Join(", ", faltan)
    End Function

    ' ===============================================================
    ' Bloque ELEMENTOS: extremos 1 y 2 y material base de la unión.
    ' ===============================================================

    Public Function SqlCargarElementos(idUnion As Integer) As String
        ' IFNULL turns a NULL origen_material1/2 into '', so the snapshot gets "" instead of a
        ' DBNull string.
        Return "SELECT id_datos_configuracion_union, id_union,
        id_elemento1, id_diametro1, id_rating1, id_colada1, id_reduccion1,
        id_material1, IFNULL(origen_material1, '') AS origen_material1,
        id_elemento2, id_diametro2, id_rating2, id_colada2, id_reduccion2,
        id_material2, IFNULL(origen_material2, '') AS origen_material2,
        id_material_base
 FROM gstpr_wm_datos_caracteristicas_union_configuracion
 WHERE f_eliminar IS NULL
   AND id_union = " & idUnion.ToString(Globalization.CultureInfo.InvariantCulture) & "
 LIMIT 1"
    End Function

    ''' <summary>
    ''' Mirrors CargarSnapshot for the configuration table: with no live row, both ends stay empty
    ''' and IdDatos stays 0.
    ''' </summary>
    Public Function CargarSnapshotElementos(funciones As Funciones, idUnion As Integer) As SnapshotElementos
        Dim s As New SnapshotElementos With {.IdUnion = idUnion}
        If funciones Is Nothing OrElse idUnion <= 0 Then Return s
        Dim dt = funciones.Consulta_datatable(SqlCargarElementos(idUnion))
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return s
        Dim r = dt.Rows(0)
        s.IdDatos = ToInt(r("id_datos_configuracion_union"))
        s.Valores.Extremo1.Elemento = ToIntNull(r("id_elemento1"))
        s.Valores.Extremo1.Diametro = ToIntNull(r("id_diametro1"))
        s.Valores.Extremo1.Rating = ToIntNull(r("id_rating1"))
        s.Valores.Extremo1.Colada = ToIntNull(r("id_colada1"))
        s.Valores.Extremo1.Reduccion = ToIntNull(r("id_reduccion1"))
        s.Valores.Extremo1.Material = ToIntNull(r("id_material1"))
        s.Valores.Extremo1.OrigenMaterial = Convert.ToString(r("origen_material1"), Globalization.CultureInfo.InvariantCulture)
        s.Valores.Extremo2.Elemento = ToIntNull(r("id_elemento2"))
        s.Valores.Extremo2.Diametro = ToIntNull(r("id_diametro2"))
        s.Valores.Extremo2.Rating = ToIntNull(r("id_rating2"))
        s.Valores.Extremo2.Colada = ToIntNull(r("id_colada2"))
        s.Valores.Extremo2.Reduccion = ToIntNull(r("id_reduccion2"))
        s.Valores.Extremo2.Material = ToIntNull(r("id_material2"))
        s.Valores.Extremo2.OrigenMaterial = Convert.ToString(r("origen_material2"), Globalization.CultureInfo.InvariantCulture)
        s.Valores.MaterialBase = ToIntNull(r("id_material_base"))
        Return s
    End Function

    ''' <summary>
    ''' INSERT/UPDATE del bloque Elementos por tandas (igual que Generales).
    ''' Los extremos viven en columnas propias de la tabla (id_elemento1,
    ''' id_diametro1, …, id_colada1/2).
    ''' soloExtremoContinuo: 1 o 2 actualiza solo ese extremo (propagación de
    ''' uniones continuas); el resto de campos no se toca.
    ''' </summary>
    Public Function GuardarElementos(funciones As Funciones,
                                     authId As String,
                                     idsUnion As IList(Of Integer),
                                     valores As ValoresElementos,
                                     Optional soloExtremoContinuo As Integer = 0) As Integer
        ' Uses the same filter, dedupe, existing-row lookup and update/insert split as Guardar,
        ' keyed on id_datos_configuracion_union instead.
        If funciones Is Nothing OrElse idsUnion Is Nothing OrElse idsUnion.Count = 0 Then Return 0
        If valores Is Nothing Then Return 0

        Dim ids = idsUnion.Where(Function(id) id > 0).Distinct().ToList()
        If ids.Count = 0 Then Return 0
        Dim idsStr = String.Join(",", ids.Select(Function(id) id.ToString(Globalization.CultureInfo.InvariantCulture)))

        Dim dtExist As DataTable = funciones.Consulta_datatable(
            "SELECT id_datos_configuracion_union, id_union
 FROM gstpr_wm_datos_caracteristicas_union_configuracion
 WHERE f_eliminar IS NULL AND id_union IN (" & idsStr & ")")
        Dim mapaUnionId As New Dictionary(Of Integer, Integer)
        If dtExist IsNot Nothing Then
            For Each r As DataRow In dtExist.Rows
                Dim idUnion = ToInt(r("id_union"))
                Dim idDatos = ToInt(r("id_datos_configuracion_union"))
                If idUnion > 0 AndAlso idDatos > 0 AndAlso Not mapaUnionId.ContainsKey(idUnion) Then
                    mapaUnionId(idUnion) = idDatos
                End If
            Next
        End If

        Dim conDatos = New List(Of Hashtable)
        Dim sinDatos = New List(Of Hashtable)
        Dim authNum As Integer = AuthAsInt(authId)
        Dim ahora As String = Format(Now, "yyyy-MM-dd HH:mm:ss")
        For Each idUnion In ids
            Dim h As New Hashtable
            ' A value of 1 or 2 writes only that side's seven columns. Any other value (0, 3, −1)
            ' writes both sides and id_material_base.
            If soloExtremoContinuo = 1 Then
                RellenarExtremo(h, 1, valores.Extremo1)
            ElseIf soloExtremoContinuo = 2 Then
                RellenarExtremo(h, 2, valores.Extremo2)
            Else
                RellenarExtremo(h, 1, valores.Extremo1)
                RellenarExtremo(h, 2, valores.Extremo2)
                h("id_material_base") = IntOrEmpty(valores.MaterialBase)
            End If
            ' The hashtable is empty only when the selected end object is Nothing; that union is
            ' then skipped.
            If h.Count = 0 Then Continue For
            If mapaUnionId.ContainsKey(idUnion) Then
                h("id_datos_configuracion_union") = mapaUnionId(idUnion)
                conDatos.Add(h)
            Else
                h("id_union") = idUnion
                h("e_crear") = authNum
                h("f_crear") = ahora
                sinDatos.Add(h)
            End If
        Next

        Dim afectadas As Integer = 0
        If conDatos.Count > 0 Then
            afectadas += funciones.update_insert_select_multiple_tabla(conDatos,
                            "gstpr_wm_datos_caracteristicas_union_configuracion",
                            "id_datos_configuracion_union")
        End If
        If sinDatos.Count > 0 Then
            afectadas += funciones.insert_multiple_tabla(sinDatos,
                          "gstpr_wm_datos_caracteristicas_union_configuracion")
        End If
        Return afectadas
    End Function

    ''' <summary>
    ''' Writes seven keys suffixed with the side number, for example lado 2 → id_elemento2 …
    ''' origen_material2. Ids pass through IntOrEmpty, so a Nothing or 0 value is written as "".
    ''' </summary>
    Private Sub RellenarExtremo(h As Hashtable, lado As Integer, e As ExtremoElemento)
        If e Is Nothing Then Return
        Dim s As String = lado.ToString(Globalization.CultureInfo.InvariantCulture)
        h("id_elemento" & s) = IntOrEmpty(e.Elemento)
        h("id_diametro" & s) = IntOrEmpty(e.Diametro)
        h("id_rating" & s) = IntOrEmpty(e.Rating)
        h("id_colada" & s) = IntOrEmpty(e.Colada)
        h("id_reduccion" & s) = IntOrEmpty(e.Reduccion)
        h("id_material" & s) = IntOrEmpty(e.Material)
        Dim tieneMat = e.Material.HasValue AndAlso e.Material.Value > 0
        ' With no material, origen is written as "". With a material and a blank origin it
        ' defaults to "manual"; otherwise the value is trimmed, so " auto " → "auto".
        h("origen_material" & s) = If(tieneMat, If(String.IsNullOrWhiteSpace(e.OrigenMaterial), "manual", e.OrigenMaterial.Trim()), "")
    End Sub

    ' ====================================================================
    ' Catálogos del extremo (tipo de pieza, material, colada, material base).
    ' ====================================================================

    ''' <summary>Catálogo de tipos de pieza para el picker de Tipo de pieza
    ''' del extremo. Lista global (sin filtro de grupo TU).</summary>
    Public Function CargarCatalogoTipoPieza(funciones As Funciones) As List(Of ItemCat)
        ' The label joins both names with " · " when both are filled and differ, for example "A"
        ' and "B" → "A · B". Otherwise it uses whichever is filled, preferring tipo_pieza. Rows
        ' with both names blank are left out.
        Return CargarLista(funciones,
            "SELECT id_tipo_pieza AS id,
  CASE
    WHEN NULLIF(TRIM(tipo_pieza), '') IS NOT NULL
     AND NULLIF(TRIM(nombre_wm), '') IS NOT NULL
     AND TRIM(tipo_pieza) <> TRIM(nombre_wm)
      THEN CONCAT(TRIM(tipo_pieza), ' · ', TRIM(nombre_wm))
    ELSE IFNULL(NULLIF(TRIM(tipo_pieza), ''), TRIM(nombre_wm))
  END AS cod
 FROM gstpr_prod_list_tipos_piezas
 WHERE NULLIF(TRIM(tipo_pieza), '') IS NOT NULL
    OR NULLIF(TRIM(nombre_wm), '') IS NOT NULL
 ORDER BY cod")
    End Function

    ''' <summary>
    ''' Candidatos de material para una unión: materiales de las necesidades
    ''' del asunto en el isométrico de la unión, con su tipo de pieza, su Ø y
    ''' si están en el spool de la unión. La clave es
    ''' {id_isometrico}/{id_spool_union}.
    ''' </summary>
    Public Function CargarMaterialesDeUnion(funciones As Funciones, idAsunto As Integer, idUnion As Integer) As CandidatosMaterial
        ' Returns the empty result (Clave "", no items) for a missing helper, a non-positive
        ' asunto or union, or when the union has no matching needs.
        Dim res As New CandidatosMaterial
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse idUnion <= 0 Then Return res
        ' Needs are matched by asunto and by the union's isometric. del_spool is the MAX of a
        ' boolean comparison across each material's needs rows, so it is 1 when any of them is in
        ' the union's spool. Because te.id_tipo_pieza is a GROUP BY key, a material whose trimmed
        ' tipo_pieza maps to several piece types yields one item per type.
        Dim dt As DataTable = funciones.Consulta_datatable(
            "SELECT uni.id_isometrico AS id_isometrico,
        IFNULL(uni.id_tramo, 0) AS id_spool_union,
        MAX(n.id_spool = IFNULL(uni.id_tramo, 0)) AS del_spool,
        m.id_material AS id,
        CONVERT(m.cod_material_cliente USING latin1) AS cod,
        CONVERT(IFNULL(m.descripcion, '') USING latin1) AS descripcion,
        IFNULL(te.id_tipo_pieza, 0) AS id_tipo_pieza,
        IFNULL(m.id_diametro, 0) AS id_diametro
 FROM gstpr_wm_uniones uni
 INNER JOIN DodoM_cm_necesidad n
         ON n.id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & "
        AND n.id_isometrico = uni.id_isometrico
        AND n.f_eliminar IS NULL
 INNER JOIN gstpr_prod_list_material_cliente m
         ON m.id_material = n.id_material AND m.f_eliminar IS NULL
 LEFT JOIN DodoM_wm_tipo_pieza_elemento te
        ON CONVERT(te.tipo_pieza_material USING latin1) = CONVERT(TRIM(m.tipo_pieza) USING latin1)
 WHERE uni.id_union = " & idUnion.ToString(Globalization.CultureInfo.InvariantCulture) & "
   AND uni.f_eliminar IS NULL
 GROUP BY uni.id_isometrico, IFNULL(uni.id_tramo, 0), m.id_material,
          m.cod_material_cliente, m.descripcion, te.id_tipo_pieza, m.id_diametro
 ORDER BY cod")
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return res
        ' All rows share the union's isometric and spool, so the first row is enough. For example,
        ' isometric 12 with no spool gives "12/0".
        res.Clave = ToInt(dt.Rows(0)("id_isometrico")).ToString(Globalization.CultureInfo.InvariantCulture) & "/" &
                    ToInt(dt.Rows(0)("id_spool_union")).ToString(Globalization.CultureInfo.InvariantCulture)
        For Each r As DataRow In dt.Rows
            res.Items.Add(New MaterialCandidato With {
                .Id = ToInt(r("id")),
                .Cod = Convert.ToString(r("cod"), Globalization.CultureInfo.InvariantCulture),
                .Descripcion = Convert.ToString(r("descripcion"), Globalization.CultureInfo.InvariantCulture),
                .IdTipoPieza = ToInt(r("id_tipo_pieza")),
                .IdDiametro = ToInt(r("id_diametro")),
                .DelSpool = (ToInt(r("del_spool")) = 1)
            })
        Next
        Return res
    End Function

    ''' <summary>
    ''' Materiales distintos de las necesidades del asunto, con su tipo de
    ''' pieza y su Ø (sin atributo de spool).
    ''' </summary>
    Public Function CargarMaterialesDeAsunto(funciones As Funciones, idAsunto As Integer) As List(Of MaterialCandidato)
        ' Same material columns and type mapping as CargarMaterialesDeUnion, but across every live
        ' need of the asunto, with no union or isometric filter; DelSpool is set to False for
        ' every item.
        Dim res As New List(Of MaterialCandidato)
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return res
        Dim dt As DataTable = funciones.Consulta_datatable(
            "SELECT m.id_material AS id,
        CONVERT(m.cod_material_cliente USING latin1) AS cod,
        CONVERT(IFNULL(m.descripcion, '') USING latin1) AS descripcion,
        IFNULL(te.id_tipo_pieza, 0) AS id_tipo_pieza,
        IFNULL(m.id_diametro, 0) AS id_diametro
 FROM DodoM_cm_necesidad n
 INNER JOIN gstpr_prod_list_material_cliente m
         ON m.id_material = n.id_material AND m.f_eliminar IS NULL
 LEFT JOIN DodoM_wm_tipo_pieza_elemento te
        ON CONVERT(te.tipo_pieza_material USING latin1) = CONVERT(TRIM(m.tipo_pieza) USING latin1)
 WHERE n.id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & "
   AND n.f_eliminar IS NULL
 GROUP BY m.id_material, m.cod_material_cliente, m.descripcion, te.id_tipo_pieza, m.id_diametro
 ORDER BY cod")
        If dt Is Nothing Then Return res
        For Each r As DataRow In dt.Rows
            res.Add(New MaterialCandidato With {
                .Id = ToInt(r("id")),
                .Cod = Convert.ToString(r("cod"), Globalization.CultureInfo.InvariantCulture),
                .Descripcion = Convert.ToString(r("descripcion"), Globalization.CultureInfo.InvariantCulture),
                .IdTipoPieza = ToInt(r("id_tipo_pieza")),
                .IdDiametro = ToInt(r("id_diametro")),
                .DelSpool = False
            })
        Next
        Return res
    End Function

    ''' <summary>
    ''' Material al extremo: simular, asignar o deshacer sobre el asunto
    ''' entero. Devuelve recuentos por extremo y alcance (spool / isométrico).
    ''' </summary>
    Public Function EjecutarMaterialExtremo(funciones As Funciones,
                                            idAsunto As Integer,
                                            accion As String,
                                            idUsuario As Integer) As ResumenMaterialExtremo
        ' The action is trimmed and lower-cased, and anything outside the three allowed values
        ' becomes "simular". For example, Nothing → "simular" and " ASIGNAR " → "asignar". Only
        ' these fixed words are placed into the CALL text, and an idUsuario ≤ 0 is sent as SQL
        ' NULL.
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return New ResumenMaterialExtremo()
        Dim acc As String = If(accion, "simular").Trim().ToLowerInvariant()
        If Not {"simular", "asignar", "deshacer"}.Contains(acc) Then acc = "simular"
        Dim dt As DataTable = funciones.Consulta_datatable(
            "CALL sp_wm_material_extremo_asignar(" & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) &
            ", '" & acc & "', " &
            If(idUsuario > 0, idUsuario.ToString(Globalization.CultureInfo.InvariantCulture), "NULL") & ")")
        ' Only the first row of the returned table is read. With no row, the result has zero
        ' counts but still carries the normalised action.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return New ResumenMaterialExtremo() With {.Accion = acc}
        Dim r As DataRow = dt.Rows(0)
        Return New ResumenMaterialExtremo With {
            .Accion = acc,
            .Extremo1 = ToInt(r("extremo1")),
            .Extremo2 = ToInt(r("extremo2")),
            .PorSpool = ToInt(r("por_spool")),
            .PorIsometrico = ToInt(r("por_isometrico"))
        }
    End Function

    ''' <summary>Cuántos extremos de configuración del asunto llevan origen_material='auto'.</summary>
    Public Function ContarMaterialExtremoAuto(funciones As Funciones, idAsunto As Integer) As Integer
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return 0
        ' In MySQL each comparison evaluates to 1 or 0, so the SUMs count 'auto' ends per side.
        ' IFNULL turns a SUM over no rows into 0. For example, 3 rows with origen_material1 'auto'
        ' and 1 with origen_material2 'auto' give 4.
        Dim dt As DataTable = funciones.Consulta_datatable(
            "SELECT IFNULL(SUM(c.origen_material1 = 'auto'), 0) + IFNULL(SUM(c.origen_material2 = 'auto'), 0) AS n
 FROM gstpr_wm_datos_caracteristicas_union_configuracion c
 INNER JOIN gstpr_wm_uniones u ON u.id_union = c.id_union AND u.f_eliminar IS NULL
 INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico
        AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & "
 WHERE c.f_eliminar IS NULL")
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0
        Return ToInt(dt.Rows(0)("n"))
    End Function

    ''' <summary>Catálogo de materiales base (material de aporte). Lista
    ''' global (sin filtro de grupo).</summary>
    Public Function CargarCatalogoMaterialBase(funciones As Funciones) As List(Of ItemCat)
        ' Only non-deleted rows whose materialbase_aporte equals 'material_aporte' are listed.
        Return CargarLista(funciones,
            "SELECT id_material_base AS id, material_base AS cod
 FROM gstpr_calidad_material_base
 WHERE f_eliminar IS NULL
   AND materialbase_aporte = 'material_aporte'
 ORDER BY material_base")
    End Function

    ''' <summary>
    ''' Motivos genéricos de nueva unión (DodoM_motivos_genericos_nueva_union).
    ''' </summary>
    Public Function CargarCatalogoMotivoNuevaUnion(funciones As Funciones) As List(Of ItemCat)
        ' The description is returned as cod, so pickers that show ItemCat.ToString display the
        ' motive text.
        Return CargarLista(funciones,
            "SELECT id_motivo_nueva_union AS id,
        CONVERT(descripcion USING latin1) AS cod
 FROM DodoM_motivos_genericos_nueva_union
 WHERE f_eliminar IS NULL
 ORDER BY descripcion")
    End Function

    ''' <summary>
    ''' Colada: catálogo del asunto. Si esa lista quedara vacía, degrada al
    ''' catálogo global gstpr_wm_colada.
    ''' </summary>
    Public Function CargarCatalogoColada(funciones As Funciones, idAsunto As Integer) As List(Of ItemCat)
        ' A non-positive asunto goes straight to the global list. Otherwise a colada belongs to
        ' the asunto if a live certificate of the asunto references it, or if live configuration
        ' rows use it as id_colada1 or id_colada2 on non-deleted, non-annulled unions of the
        ' asunto's isometrics.
        If idAsunto <= 0 Then Return CargarCatalogoColadaGlobal(funciones)
        Dim sAs As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' Coladas del asunto = certificados del asunto y/o las ya usadas en configuración (1&2) de sus uniones.
        Dim dtAs = CargarLista(funciones,
            "SELECT DISTINCT c.id_colada AS id, CONVERT(c.cod_colada USING latin1) AS cod
 FROM gstpr_wm_colada c
 WHERE c.f_eliminar IS NULL
   AND (
     EXISTS (
       SELECT 1
       FROM gstpr_wm_certificados_coladas f
       WHERE f.id_certificado_colada = c.id_certificado_colada
         AND f.id_asunto = " & sAs & "
         AND f.f_eliminar IS NULL
     )
     OR EXISTS (
       SELECT 1
       FROM gstpr_wm_datos_caracteristicas_union_configuracion cfg
       INNER JOIN gstpr_wm_uniones u
         ON u.id_union = cfg.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
       INNER JOIN gstpr_wm_isometricos i
         ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL
        AND i.id_asunto = " & sAs & "
       WHERE cfg.f_eliminar IS NULL
         AND (cfg.id_colada1 = c.id_colada OR cfg.id_colada2 = c.id_colada)
     )
   )
 ORDER BY cod")
        ' An empty asunto list falls back to the global catalogue. Because CargarLista catches
        ' errors and returns an empty list, a failed asunto query also falls back.
        If dtAs Is Nothing OrElse dtAs.Count = 0 Then Return CargarCatalogoColadaGlobal(funciones)
        Return dtAs
    End Function

    ''' <summary>Catálogo global de coladas (gstpr_wm_colada, no borradas).</summary>
    Public Function CargarCatalogoColadaGlobal(funciones As Funciones) As List(Of ItemCat)
        ' Non-deleted coladas ordered by code and cut at the first 5000.
        Return CargarLista(funciones,
            "SELECT id_colada AS id, CONVERT(cod_colada USING latin1) AS cod
 FROM gstpr_wm_colada
 WHERE f_eliminar IS NULL
 ORDER BY cod_colada
 LIMIT 5000")
    End Function

    ''' <summary>Resuelve un ítem de catálogo por id y tipo («pieza»,
    ''' «diametro», «rating», «colada», «matbase», «material»).</summary>
    Public Function ResolverItemCatalogo(funciones As Funciones, tipo As String, id As Integer) As ItemCat
        ' The type is trimmed and lower-cased, so " Colada " selects "colada". An unknown type, an
        ' id ≤ 0 or a blank type returns Nothing without running a query.
        If funciones Is Nothing OrElse id <= 0 OrElse String.IsNullOrWhiteSpace(tipo) Then Return Nothing
        Dim sql As String = Nothing
        Select Case tipo.Trim().ToLowerInvariant()
            Case "pieza"
                ' Uses the same label expression as CargarCatalogoTipoPieza, so a resolved piece
                ' shows the same text as in the picker.
                sql = "SELECT id_tipo_pieza AS id,
  CASE
    WHEN NULLIF(TRIM(tipo_pieza), '') IS NOT NULL
     AND NULLIF(TRIM(nombre_wm), '') IS NOT NULL
     AND TRIM(tipo_pieza) <> TRIM(nombre_wm)
      THEN CONCAT(TRIM(tipo_pieza), ' · ', TRIM(nombre_wm))
    ELSE IFNULL(NULLIF(TRIM(tipo_pieza), ''), TRIM(nombre_wm))
  END AS cod
 FROM gstpr_prod_list_tipos_piezas
 WHERE id_tipo_pieza = " & id.ToString(Globalization.CultureInfo.InvariantCulture) & "
 LIMIT 1"
            Case "diametro"
                sql = "SELECT id_diametro AS id, CAST(diametro_pulgadas AS CHAR) AS cod
 FROM gstpr_iso_diametros WHERE id_diametro = " & id.ToString(Globalization.CultureInfo.InvariantCulture) & " LIMIT 1"
            Case "rating"
                sql = "SELECT id_rating AS id, rating AS cod
 FROM gstpr_iso_rating WHERE id_rating = " & id.ToString(Globalization.CultureInfo.InvariantCulture) & " LIMIT 1"
            Case "colada"
                ' Only the colada and matbase lookups skip soft-deleted rows; the other types
                ' resolve an id whatever its f_eliminar value.
                sql = "SELECT id_colada AS id, CONVERT(cod_colada USING latin1) AS cod
 FROM gstpr_wm_colada WHERE id_colada = " & id.ToString(Globalization.CultureInfo.InvariantCulture) & " AND f_eliminar IS NULL LIMIT 1"
            Case "matbase"
                sql = "SELECT id_material_base AS id, material_base AS cod
 FROM gstpr_calidad_material_base WHERE id_material_base = " & id.ToString(Globalization.CultureInfo.InvariantCulture) & " AND f_eliminar IS NULL LIMIT 1"
            Case "material"
                sql = "SELECT id_material AS id,
        CONVERT(cod_material_cliente USING latin1) AS cod,
        CONVERT(IFNULL(descripcion, '') USING latin1) AS descripcion
 FROM gstpr_prod_list_material_cliente
 WHERE id_material = " & id.ToString(Globalization.CultureInfo.InvariantCulture) & " LIMIT 1"
            Case Else
                Return Nothing
        End Select
        Dim lista = CargarLista(funciones, sql)
        ' Returns the first item, or Nothing when the lookup found nothing or failed, since
        ' CargarLista catches the error.
        Return If(lista Is Nothing OrElse lista.Count = 0, Nothing, lista(0))
    End Function

    ' ====================================================================
    ' Cadena de la unión (DodoM_wm_union_cadena + DodoM_wm_iso_cadena_cfg).
    ' Las uniones van numeradas en el orden de la cadena; el vínculo
    ' cadena-isométrico fija el sentido, que determina el orden de los extremos:
    ' LR → Extremo 1 = izquierdo, Extremo 2 = derecho; RL → al revés.
    ' ====================================================================

    ''' <summary>Posición de la unión en su cadena: orden, cadena y el
    ''' sentido del vínculo cadena-isométrico (DodoM_wm_iso_cadena_cfg.sentido),
    ''' con su unión anterior y su siguiente si existen.</summary>
    Public Function ObtenerInfoCadena(funciones As Funciones, idUnion As Integer) As InfoCadenaUnion
        ' Makes up to three queries: the union's chain row with its config, then the rows at orden
        ' − 1 and orden + 1 in the same isometric and chain. A union with no chain row returns the
        ' defaults (IdIsometrico 0, no neighbours) without the neighbour queries.
        Dim res As New InfoCadenaUnion()
        If funciones Is Nothing OrElse idUnion <= 0 Then Return res
        Dim dt As DataTable = funciones.Consulta_datatable(
            "SELECT c.id_isometrico, c.id_cadena, c.orden, IFNULL(cfg.sentido,'LR') AS sentido
 FROM DodoM_wm_union_cadena c
 LEFT JOIN DodoM_wm_iso_cadena_cfg cfg
   ON cfg.id_isometrico = c.id_isometrico AND cfg.id_cadena = c.id_cadena AND cfg.f_eliminar IS NULL
 WHERE c.id_union = " & idUnion.ToString(Globalization.CultureInfo.InvariantCulture) & "
 LIMIT 1")
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return res
        res.IdIsometrico = ToInt(dt.Rows(0)("id_isometrico"))
        res.IdCadena = ToInt(dt.Rows(0)("id_cadena"))
        ' A chain id that is missing or ≤ 0 is treated as chain 1, the same default
        ' CrearUnionCadena uses.
        If res.IdCadena <= 0 Then res.IdCadena = 1
        res.Orden = ToInt(dt.Rows(0)("orden"))
        res.Sentido = Convert.ToString(dt.Rows(0)("sentido"), Globalization.CultureInfo.InvariantCulture)
        ' A chain with no live config row, or a blank sentido, is read as "LR".
        If String.IsNullOrWhiteSpace(res.Sentido) Then res.Sentido = "LR"
        ' Neighbours are found by exact orden ± 1, so for orden 4 the code looks at 3 and 5. A gap
        ' in the numbering leaves that neighbour as 0.
        Dim dtAnt As DataTable = funciones.Consulta_datatable(
            "SELECT id_union FROM DodoM_wm_union_cadena
 WHERE id_isometrico = " & res.IdIsometrico.ToString(Globalization.CultureInfo.InvariantCulture) & "
   AND id_cadena = " & res.IdCadena.ToString(Globalization.CultureInfo.InvariantCulture) & "
   AND orden = " & (res.Orden - 1).ToString(Globalization.CultureInfo.InvariantCulture) & "
 LIMIT 1")
        If dtAnt IsNot Nothing AndAlso dtAnt.Rows.Count > 0 Then res.IdUnionAnterior = ToInt(dtAnt.Rows(0)("id_union"))
        Dim dtSig As DataTable = funciones.Consulta_datatable(
            "SELECT id_union FROM DodoM_wm_union_cadena
 WHERE id_isometrico = " & res.IdIsometrico.ToString(Globalization.CultureInfo.InvariantCulture) & "
   AND id_cadena = " & res.IdCadena.ToString(Globalization.CultureInfo.InvariantCulture) & "
   AND orden = " & (res.Orden + 1).ToString(Globalization.CultureInfo.InvariantCulture) & "
 LIMIT 1")
        If dtSig IsNot Nothing AndAlso dtSig.Rows.Count > 0 Then res.IdUnionSiguiente = ToInt(dtSig.Rows(0)("id_union"))
        Return res
    End Function

    ''' <summary>
    ''' Extremo de la unión ANTERIOR que toca ESTA unión (el dcha si el
    ''' sentido es LR; el izq si es RL) y el lado de esta unión por el que
    ''' entra. Sin unión anterior devuelve lado 0.
    ''' Devuelve (extremoEntrada 1/2, extremoAPropagar, origen).
    ''' </summary>
    Public Function ExtremoCascadaDesdeAnterior(funciones As Funciones, idUnion As Integer) As Tuple(Of Integer, ExtremoElemento, String)
        ' Returns (0, empty end, "") when there is no previous union. With sentido LR, the
        ' previous union's Extremo2 enters this union as side 1. Any other sentido, compared
        ' case-insensitively, takes the previous union's Extremo1 into side 2.
        Dim pasoPorNext = Tuple.Create(0, New ExtremoElemento(), "")
        Dim info = ObtenerInfoCadena(funciones, idUnion)
        If info.IdUnionAnterior <= 0 Then Return pasoPorNext
        ' If the previous union has no configuration row, the copied end is all Nothing.
        Dim snapA = CargarSnapshotElementos(funciones, info.IdUnionAnterior)
        If String.Equals(info.Sentido, "LR", StringComparison.OrdinalIgnoreCase) Then
            Return Tuple.Create(1, ClonarExtremo(snapA.Valores.Extremo2), "← unión anterior · extremo dcha (sentido LR)")
        Else
            Return Tuple.Create(2, ClonarExtremo(snapA.Valores.Extremo1), "← unión anterior · extremo izq (sentido RL)")
        End If
    End Function

    ''' <summary>
    ''' Field-by-field copy, so later edits to the returned end do not touch the snapshot it came
    ''' from; Nothing yields an empty end.
    ''' </summary>
    Private Function ClonarExtremo(e As ExtremoElemento) As ExtremoElemento
        If e Is Nothing Then Return New ExtremoElemento()
        Return New ExtremoElemento With {
            .Elemento = e.Elemento, .Diametro = e.Diametro, .Rating = e.Rating,
            .Colada = e.Colada, .Reduccion = e.Reduccion, .Material = e.Material,
            .OrigenMaterial = e.OrigenMaterial}
    End Function

    ''' <summary>
    ''' Crea una unión en la cadena de un isométrico: inserta la fila en
    ''' gstpr_wm_uniones y la coloca en DodoM_wm_union_cadena (al final o en
    ''' la posición indicada).
    ''' </summary>
    Public Function CrearUnionCadena(funciones As Funciones,
                                     authId As String,
                                     idIsometrico As Integer,
                                     codUnion As String,
                                     Optional ordenInsertar As Integer = 0,
                                     Optional idCadena As Integer = 1,
                                     Optional esNueva As Boolean = True,
                                     Optional idUnionAntes As Integer = 0,
                                     Optional idUnionDespues As Integer = 0,
                                     Optional idUnionReemplazada As Integer = 0,
                                     Optional motivo As String = "",
                                     Optional idMotivoNuevaUnion As Integer = 0) As Integer
        ' Returns the new union id, or 0 on invalid input, a duplicate code in the same isometric,
        ' or a failed re-read. Steps run in this order: insert the union, create its initial
        ' states, ensure the chain config, place it in the chain, then write the cut records.
        If funciones Is Nothing OrElse idIsometrico <= 0 OrElse String.IsNullOrWhiteSpace(codUnion) Then Return 0
        ' Trims the code and removes apostrophes, e.g. "U'12 " → "U12". The same cleaned value is
        ' used in the duplicate check, the insert and the re-query, so all three match.
        Dim cod As String = codUnion.Trim().Replace("'", "")
        Dim dtDup As DataTable = funciones.Consulta_datatable(
            "SELECT id_union FROM gstpr_wm_uniones
 WHERE f_eliminar IS NULL AND id_isometrico = " & idIsometrico.ToString(Globalization.CultureInfo.InvariantCulture) & "
   AND CONVERT(cod_union USING latin1) = CONVERT('" & cod & "' USING latin1)
 LIMIT 1")
        If dtDup IsNot Nothing AndAlso dtDup.Rows.Count > 0 Then Return 0
        Dim authNum As Integer = AuthAsInt(authId)
        Dim ahora As String = Format(Now, "yyyy-MM-dd HH:mm:ss")
        Dim hUnion As New Hashtable From {
            {"cod_union", cod}, {"id_isometrico", idIsometrico},
            {"is_nueva", If(esNueva, "1", "0")}, {"e_crear", authNum}, {"f_crear", ahora}
        }
        funciones.insert_multiple_tabla(New List(Of Hashtable) From {hUnion}, "gstpr_wm_uniones")
        ' The new id is found by re-querying the newest live union with this isometric and code;
        ' the insert helper's return value is not used.
        Dim dtNew As DataTable = funciones.Consulta_datatable(
            "SELECT id_union FROM gstpr_wm_uniones
 WHERE f_eliminar IS NULL AND id_isometrico = " & idIsometrico.ToString(Globalization.CultureInfo.InvariantCulture) & "
   AND CONVERT(cod_union USING latin1) = CONVERT('" & cod & "' USING latin1)
 ORDER BY id_union DESC LIMIT 1")
        If dtNew Is Nothing OrElse dtNew.Rows.Count = 0 Then Return 0
        Dim nuevaId As Integer = ToInt(dtNew.Rows(0)("id_union"))
        If nuevaId <= 0 Then Return 0
        ' Creates the initial state row only if the union has none yet.
        AsegurarEstadoInicialUnion(funciones, authNum, nuevaId, ahora)
        If idCadena <= 0 Then idCadena = 1
        ' With INSERT IGNORE, a config row that already exists with the same key is left as it is,
        ' so its sentido is not reset to 'LR'. The authId text is inserted with single quotes
        ' doubled.
        funciones.Consulta_datatable(
            "INSERT IGNORE INTO DodoM_wm_iso_cadena_cfg
  (id_isometrico, id_cadena, sentido, etiqueta, revisada, e_crear, f_crear)
VALUES (" & idIsometrico.ToString(Globalization.CultureInfo.InvariantCulture) & ", " &
                             idCadena.ToString(Globalization.CultureInfo.InvariantCulture) &
   ", 'LR', 'principal', 0, '" & (If(authId, "")).Replace("'", "''") & "', NOW(3))")
        ' Without a requested position the union is appended at MAX(orden) + 1: with orders 1..5
        ' it gets 6, and in an empty chain it gets 1.
        Dim ordenIns As Integer = ordenInsertar
        If ordenIns <= 0 Then
            Dim dtOrden As DataTable = funciones.Consulta_datatable(
                "SELECT IFNULL(MAX(orden),0)+1 AS n FROM DodoM_wm_union_cadena
 WHERE id_isometrico = " & idIsometrico.ToString(Globalization.CultureInfo.InvariantCulture) & "
   AND id_cadena = " & idCadena.ToString(Globalization.CultureInfo.InvariantCulture))
            ordenIns = If(dtOrden IsNot Nothing AndAlso dtOrden.Rows.Count > 0, ToInt(dtOrden.Rows(0)("n")), 1)
        Else
            ' Inserting at position 3 in a chain numbered 1..5 moves rows 3, 4, 5 to 4, 5, 6.
            ' Updating from the highest orden down means no two rows hold the same orden at any
            ' step.
            funciones.Consulta_datatable(
                "UPDATE DodoM_wm_union_cadena
 SET orden = orden + 1, e_modif = 'config-uniones', f_modif = NOW(3)
 WHERE id_isometrico = " & idIsometrico.ToString(Globalization.CultureInfo.InvariantCulture) & "
   AND id_cadena = " & idCadena.ToString(Globalization.CultureInfo.InvariantCulture) & "
   AND orden >= " & ordenIns.ToString(Globalization.CultureInfo.InvariantCulture) & "
 ORDER BY orden DESC")
        End If
        ' When the replaced union has a chain row, the new union takes its orden and chain. The
        ' old chain row is then deleted, so the new union fills the same slot.
        If idUnionReemplazada > 0 Then
            Dim dtOrdRep As DataTable = funciones.Consulta_datatable(
                "SELECT orden, id_cadena FROM DodoM_wm_union_cadena WHERE id_union = " & idUnionReemplazada.ToString(Globalization.CultureInfo.InvariantCulture) & " LIMIT 1")
            If dtOrdRep IsNot Nothing AndAlso dtOrdRep.Rows.Count > 0 Then
                ordenIns = ToInt(dtOrdRep.Rows(0)("orden"))
                idCadena = ToInt(dtOrdRep.Rows(0)("id_cadena"))
                If idCadena <= 0 Then idCadena = 1
            End If
            funciones.Consulta_datatable("DELETE FROM DodoM_wm_union_cadena WHERE id_union = " & idUnionReemplazada.ToString(Globalization.CultureInfo.InvariantCulture))
        End If
        Dim hCadena As New Hashtable From {
            {"id_union", nuevaId}, {"id_isometrico", idIsometrico}, {"id_cadena", idCadena},
            {"orden", ordenIns}, {"e_crear", If(authId, "")}, {"f_crear", ahora}
        }
        funciones.insert_multiple_tabla(New List(Of Hashtable) From {hCadena}, "DodoM_wm_union_cadena")
        ' A cut record is written for the new union when it is new, replaces another union or has
        ' a predecessor. is_nueva is "1" in the first two cases, and orden_snapshot keeps the
        ' position it was given.
        If esNueva OrElse idUnionReemplazada > 0 OrElse idUnionAntes > 0 Then
            Dim hCorte As New Hashtable From {
                {"id_union", nuevaId},
                {"is_nueva", If(esNueva OrElse idUnionReemplazada > 0, "1", "0")},
                {"is_cortada", "0"}, {"cuenta_cliente", "1"},
                {"motivo", If(motivo, "")}, {"e_crear", authNum}, {"f_crear", ahora}
            }
            If idMotivoNuevaUnion > 0 Then hCorte("id_motivo_nueva_union") = idMotivoNuevaUnion
            If idUnionAntes > 0 Then hCorte("id_union_antes") = idUnionAntes
            If idUnionDespues > 0 Then hCorte("id_union_despues") = idUnionDespues
            If idUnionReemplazada > 0 Then hCorte("id_union_reemplazada") = idUnionReemplazada
            hCorte("id_cadena") = idCadena
            hCorte("orden_snapshot") = ordenIns
            funciones.insert_multiple_tabla(New List(Of Hashtable) From {hCorte}, "gstpr_wm_datos_uniones_cortadas")
        End If
        ' A second record marks the replaced union as cut and links it forward to the new union. A
        ' blank motivo defaults to "Reemplazada por " plus the new code, and f_corte stores the
        ' date only.
        If idUnionReemplazada > 0 Then
            Dim hOld As New Hashtable From {
                {"id_union", idUnionReemplazada}, {"is_cortada", "1"}, {"is_nueva", "0"},
                {"motivo", If(String.IsNullOrWhiteSpace(motivo), "Reemplazada por " & cod, motivo)},
                {"id_union_despues", nuevaId},
                {"e_crear", authNum}, {"f_crear", ahora},
                {"f_corte", Format(Now, "yyyy-MM-dd")}
            }
            If idMotivoNuevaUnion > 0 Then hOld("id_motivo_nueva_union") = idMotivoNuevaUnion
            funciones.insert_multiple_tabla(New List(Of Hashtable) From {hOld}, "gstpr_wm_datos_uniones_cortadas")
        End If
        Return nuevaId
    End Function

    ''' <summary>
    ''' Marca motivo genérico de nueva unión en gstpr_wm_datos_uniones_cortadas
    ''' y la unión como nueva.
    ''' </summary>
    Public Function AsignarMotivoNuevaUnion(funciones As Funciones,
                                            authId As String,
                                            idsUnion As IEnumerable(Of Integer),
                                            idMotivoNuevaUnion As Integer,
                                            Optional motivo As String = "") As Integer
        ' For each distinct positive id, updates the union's most recent live cut record, or
        ' inserts one if none exists, then flags the union is_nueva = '1'. The count is the number
        ' of unions processed, not checked against the helpers' results.
        If funciones Is Nothing OrElse idsUnion Is Nothing OrElse idMotivoNuevaUnion <= 0 Then Return 0
        Dim ids = idsUnion.Where(Function(x) x > 0).Distinct().ToList()
        If ids.Count = 0 Then Return 0
        Dim authNum As Integer = AuthAsInt(authId)
        Dim ahora As String = Format(Now, "yyyy-MM-dd HH:mm:ss")
        Dim m As String = If(motivo, "").Trim()
        Dim aplicadas As Integer = 0

        For Each idUnion In ids
            Dim idUnS As String = idUnion.ToString(Globalization.CultureInfo.InvariantCulture)
            ' The newest record is the one with the highest id_datos_union_cortada, and it is the
            ' only one updated.
            Dim dt As DataTable = funciones.Consulta_datatable(
                "SELECT id_datos_union_cortada
 FROM gstpr_wm_datos_uniones_cortadas
 WHERE f_eliminar IS NULL AND id_union = " & idUnS & "
 ORDER BY id_datos_union_cortada DESC
 LIMIT 1")
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim idCorte = ToInt(dt.Rows(0)("id_datos_union_cortada"))
                Dim hc As New Hashtable From {
                    {"id_datos_union_cortada", idCorte},
                    {"motivo", m},
                    {"id_motivo_nueva_union", idMotivoNuevaUnion},
                    {"is_nueva", "1"},
                    {"e_crear", authNum},
                    {"f_crear", ahora}
                }
                funciones.update_insert_select_multiple_tabla(New List(Of Hashtable) From {hc},
                    "gstpr_wm_datos_uniones_cortadas", "id_datos_union_cortada")
            Else
                Dim hc As New Hashtable From {
                    {"id_union", idUnion},
                    {"motivo", m},
                    {"id_motivo_nueva_union", idMotivoNuevaUnion},
                    {"is_nueva", "1"},
                    {"is_cortada", "0"},
                    {"cuenta_cliente", "1"},
                    {"e_crear", authNum},
                    {"f_crear", ahora}
                }
                funciones.insert_multiple_tabla(New List(Of Hashtable) From {hc},
                    "gstpr_wm_datos_uniones_cortadas")
            End If
            funciones.ejecutar_update(
                "UPDATE gstpr_wm_uniones SET is_nueva = '1' WHERE id_union = " & idUnS &
                " AND f_eliminar IS NULL")
            aplicadas += 1
        Next
        Return aplicadas
    End Function

    ''' <summary>
    ''' Sets the active, fabrication and test states to 1, all with the same timestamp. It does
    ''' nothing when any live state row already exists for the union.
    ''' </summary>
    Private Sub AsegurarEstadoInicialUnion(funciones As Funciones, authNum As Integer, idUnion As Integer, ahora As String)
        If funciones Is Nothing OrElse idUnion <= 0 Then Return
        Dim dt As DataTable = funciones.Consulta_datatable(
            "SELECT id_estado_union FROM gstpr_wm_datos_estados_union
 WHERE f_eliminar IS NULL AND id_union = " & idUnion.ToString(Globalization.CultureInfo.InvariantCulture) & "
 LIMIT 1")
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then Return
        Dim h As New Hashtable From {
            {"id_union", idUnion},
            {"id_estado_activo", 1}, {"f_estado_activo", ahora},
            {"id_estado_fabricacion", 1}, {"f_estado_fabricacion", ahora},
            {"id_estado_ensayo", 1}, {"f_estado_ensayo", ahora},
            {"e_crear", authNum}, {"f_crear", ahora}
        }
        funciones.insert_multiple_tabla(New List(Of Hashtable) From {h}, "gstpr_wm_datos_estados_union")
    End Sub

    ''' <summary>
    ''' The forward counterpart of ExtremoCascadaDesdeAnterior. With LR, the origin's Extremo2
    ''' becomes the next union's Extremo1; otherwise the origin's Extremo1 becomes its Extremo2.
    ''' Returns 0 when there is no next union, or else GuardarElementos' count.
    ''' </summary>
    Public Function PropagarExtremoSiguiente(funciones As Funciones, authId As String, idUnionOrigen As Integer) As Integer
        Dim info = ObtenerInfoCadena(funciones, idUnionOrigen)
        If info.IdUnionSiguiente <= 0 Then Return 0
        Dim snapA = CargarSnapshotElementos(funciones, idUnionOrigen)
        Dim esLR As Boolean = String.Equals(info.Sentido, "LR", StringComparison.OrdinalIgnoreCase)
        Dim v As New ValoresElementos()
        Dim ladoEntrada As Integer
        If esLR Then
            v.Extremo1 = ClonarExtremo(snapA.Valores.Extremo2)
            ladoEntrada = 1
        Else
            v.Extremo2 = ClonarExtremo(snapA.Valores.Extremo1)
            ladoEntrada = 2
        End If
        ' Single-side mode writes only the entering end, so the next union's other end and its
        ' material base keep their stored values.
        Return GuardarElementos(funciones, authId, New List(Of Integer) From {info.IdUnionSiguiente}, v, ladoEntrada)
    End Function

    ''' <summary>
    ''' Parses through invariant text, so "12" → 12 while "3.5", "abc", "True" or DBNull → 0. Every
    ''' id read in this module therefore falls back to 0 on unexpected data.
    ''' </summary>
    Private Function ToInt(v As Object) As Integer
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Dim i As Integer
        If Integer.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture),
                            Globalization.NumberStyles.Integer,
                            Globalization.CultureInfo.InvariantCulture, i) Then Return i
        Return 0
    End Function

    ''' <summary>
    ''' Zero and negative values become Nothing, so a stored 0 reads back as "not set".
    ''' </summary>
    Private Function ToIntNull(v As Object) As Integer?
        Dim i As Integer = ToInt(v)
        Return If(i > 0, CType(i, Integer?), Nothing)
    End Function

    ''' <summary>
    ''' NumberStyles.Any with the invariant culture accepts group separators and signs, e.g.
    ''' "1,234.5" → 1234.5. Unparseable text gives Nothing, while 0 is kept.
    ''' </summary>
    Private Function ToDecNull(v As Object) As Decimal?
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Dim d As Decimal
        If Decimal.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture),
                            Globalization.NumberStyles.Any,
                            Globalization.CultureInfo.InvariantCulture, d) Then Return d
        Return Nothing
    End Function

    ''' <summary>
    ''' A missing or non-numeric authId gives 0. The chain tables receive authId as raw text
    ''' instead, so the same user is stored in two forms.
    ''' </summary>
    Private Function AuthAsInt(authId As String) As Integer
        Dim i As Integer
        If Integer.TryParse(If(authId, ""), Globalization.NumberStyles.Integer,
                            Globalization.CultureInfo.InvariantCulture, i) Then Return i
        Return 0
    End Function

End Module
