' Loads, copies and edits the section index of a dossier, stored in DodoM_doc_dosier_indice and
' DodoM_doc_dosier_seccion, picking the most specific row among the asunto, client and global
' scopes. CargarEnNivel is the single read path: it selects one index row through the SQL ordering
' and then fills Secciones from CargarSecciones. CrearOverrideAsunto copies a client or global
' index into a new asunto-scoped one, section by section. EliminarOverrideAsunto soft-deletes that
' copy so that resolution falls back to the broader scopes. Every section write goes through
' ValidarSeccion, which normalises Origen in place. Deletes only set f_eliminar, and every read
' filters on f_eliminar IS NULL.
Imports System.Globalization

''' <summary>
''' Resolución / clonación de índices de dosier por obra (asunto).
''' Tablas: DodoM_doc_dosier_indice / DodoM_doc_dosier_seccion.
''' Resolución con prioridad: obra (id_asunto) &gt; cliente (id_cliente) &gt; global.
''' </summary>
Public Class DocumentoDosierIndice

    ''' <summary>
    ''' Dossier code that callers can pass as codDosier to the loaders below.
    ''' </summary>
    Public Const CodDosierCalidad As String = "DOSSIER_CALIDAD"

#Region "Modelo"

    ''' <summary>
    ''' One row of DodoM_doc_dosier_seccion; empty code strings stand for NULL columns, both on load
    ''' and on write.
    ''' </summary>
    Public Class Seccion
        Public Property Id As Integer
        Public Property Orden As Integer
        Public Property Cod As String = ""
        Public Property Titulo As String = ""
        ''' <summary>
        ''' ValidarSeccion trims and upper-cases this before any write, so " upload " is stored as
        ''' "UPLOAD".
        ''' </summary>
        Public Property Origen As String = "GENERAR" ' GENERAR | UPLOAD | VACIO
        Public Property CodFormato As String = ""
        Public Property CodGenerador As String = ""
        Public Property CodPlantilla As String = ""
        ''' <summary>
        ''' Values of zero or less are written as NULL; an UPLOAD section needs a positive value
        ''' here.
        ''' </summary>
        Public Property IdTipoFichero As Integer?
        Public Property Standalone As Boolean
        Public Property Obligatorio As Boolean
    End Class

    ''' <summary>
    ''' The numeric values follow resolution priority: 1 is the most specific scope.
    ''' </summary>
    Public Enum NivelPlantilla
        Asunto = 1
        Cliente = 2
        Global_ = 3
    End Enum

    Public Property Id As Integer
    Public Property Cod As String = ""
    Public Property Nombre As String = ""
    Public Property IdAsunto As Integer?
    Public Property IdCliente As Integer?
    Public Property Secciones As New List(Of Seccion)

    ''' <summary>
    ''' Derived only from which ids are set; an index with both ids set counts as Asunto.
    ''' </summary>
    Public ReadOnly Property Nivel As NivelPlantilla
        Get
            If IdAsunto.HasValue Then Return NivelPlantilla.Asunto
            If IdCliente.HasValue Then Return NivelPlantilla.Cliente
            Return NivelPlantilla.Global_
        End Get
    End Property

    ''' <summary>
    ''' Example: with IdAsunto = 7 this gives "obra (asunto 7)". Each .Value is read only after
    ''' Nivel has confirmed that the id is set.
    ''' </summary>
    Public ReadOnly Property NivelTexto As String
        Get
            Select Case Nivel
                Case NivelPlantilla.Asunto : Return "obra (asunto " & IdAsunto.Value.ToString(CultureInfo.InvariantCulture) & ")"
                Case NivelPlantilla.Cliente : Return "cliente (" & IdCliente.Value.ToString(CultureInfo.InvariantCulture) & ")"
                Case Else : Return "global"
            End Select
        End Get
    End Property

#End Region

#Region "Carga / resolución"

    ''' <summary>
    ''' With no level, the query accepts every scope and the ORDER BY in CargarEnNivel returns the
    ''' most specific match.
    ''' </summary>
    Public Shared Function Cargar(fn As Funciones, codDosier As String, idAsunto As Integer, idCliente As Integer) As DocumentoDosierIndice
        Return CargarEnNivel(fn, codDosier, idAsunto, idCliente, Nothing)
    End Function

    ''' <summary>
    ''' With a level, only rows of exactly that scope match; the Asunto filter ignores id_cliente.
    ''' Returns Nothing when no live row matches.
    ''' </summary>
    Public Shared Function CargarEnNivel(fn As Funciones, codDosier As String, idAsunto As Integer, idCliente As Integer, nivel As NivelPlantilla?) As DocumentoDosierIndice
        Dim extra = ""
        If nivel.HasValue Then
            Select Case nivel.Value
                Case NivelPlantilla.Asunto
                    extra = " AND id_asunto = " & idAsunto
                Case NivelPlantilla.Cliente
                    extra = " AND id_asunto IS NULL AND id_cliente = " & idCliente
                Case NivelPlantilla.Global_
                    extra = " AND id_asunto IS NULL AND id_cliente IS NULL"
            End Select
        Else
            ' Example: idAsunto = 7, idCliente = 3 admits rows (7,3), (7,NULL), (NULL,3) and
            ' (NULL,NULL), but not rows for other obras or clients.
            extra = " AND (id_asunto = " & idAsunto & " OR id_asunto IS NULL)" &
                    " AND (id_cliente = " & idCliente & " OR id_cliente IS NULL)"
        End If

        ' IS NULL sorts as 0 for set columns, so specific rows come first: (7,3) yields (0,0) and
        ' wins, then (7,NULL) at (0,1), (NULL,3) at (1,0) and global at (1,1).
        Dim sql As String = "SELECT id_dosier_indice, cod_dosier, nombre, id_asunto, id_cliente
             FROM DodoM_doc_dosier_indice
             WHERE f_eliminar IS NULL
               AND cod_dosier = '" & Esc(codDosier) & "'" & extra & "
             ORDER BY (id_asunto IS NULL), (id_cliente IS NULL)
             LIMIT 1"
        Dim dtI As DataTable = fn.Consulta_datatable(sql)
        ' A failed query and an empty result are both reported as Nothing.
        If dtI Is Nothing OrElse dtI.Rows.Count = 0 Then Return Nothing

        Dim ri = dtI.Rows(0)
        Dim idx As New DocumentoDosierIndice With {
            .Id = Convert.ToInt32(ri("id_dosier_indice"), CultureInfo.InvariantCulture),
            .Cod = Texto(ri, "cod_dosier"),
            .Nombre = Texto(ri, "nombre"),
            .IdAsunto = IntNulo(ri, "id_asunto"),
            .IdCliente = IntNulo(ri, "id_cliente")
        }
        ' Sections are loaded only after the header, because they are looked up by idx.Id.
        idx.Secciones.AddRange(CargarSecciones(fn, idx.Id))
        Return idx
    End Function

#End Region

#Region "Override de obra"

    ''' <summary>
    ''' Counts live asunto-scoped rows for the code; a non-numeric result leaves c at 0 and gives
    ''' False.
    ''' </summary>
    Public Shared Function ExisteOverrideAsunto(fn As Funciones, codDosier As String, idAsunto As Integer) As Boolean
        Dim c As Integer
        Integer.TryParse(fn.Consulta_string("SELECT COUNT(*) AS n FROM DodoM_doc_dosier_indice
             WHERE f_eliminar IS NULL AND cod_dosier = '" & Esc(codDosier) & "'
               AND id_asunto = " & idAsunto, "n"), c)
        Return c > 0
    End Function

    ''' <summary>
    ''' An existing override is returned as is, so repeated calls create nothing new. Otherwise the
    ''' source is the client index, then the global index, never another obra's; with neither, it
    ''' throws.
    ''' </summary>
    Public Shared Function CrearOverrideAsunto(fn As Funciones,
                                               codDosier As String,
                                               idAsunto As Integer,
                                               idCliente As Integer,
                                               authId As Integer) As DocumentoDosierIndice
        If ExisteOverrideAsunto(fn, codDosier, idAsunto) Then
            Return CargarEnNivel(fn, codDosier, idAsunto, idCliente, NivelPlantilla.Asunto)
        End If

        Dim fuente = CargarEnNivel(fn, codDosier, idAsunto, idCliente, NivelPlantilla.Cliente)
        If fuente Is Nothing Then fuente = CargarEnNivel(fn, codDosier, idAsunto, idCliente, NivelPlantilla.Global_)
        If fuente Is Nothing Then Throw New InvalidOperationException("No hay plantilla de cliente ni global desde la que copiar.")

        Dim nombre As String = fuente.Nombre
        ' The suffix is added only if the name doesn't already contain it, ignoring case:
        ' "Dossier" becomes "Dossier (obra)".
        If nombre.IndexOf("(obra)", StringComparison.OrdinalIgnoreCase) < 0 Then nombre &= " (obra)"

        Dim newId As Integer = fn.ejecutar_insert("INSERT INTO DodoM_doc_dosier_indice
               (cod_dosier, id_asunto, id_cliente, nombre, e_crear, f_crear)
             VALUES ('" & Esc(codDosier) & "', " & idAsunto & ", " & idCliente & ",
                     '" & Esc(nombre) & "', " & authId & ", NOW())")
        ' Sections are copied only after the header insert returns a positive id.
        If newId <= 0 Then Throw New InvalidOperationException("No se pudo crear el índice de obra.")

        ' Each copy keeps the source's Orden, codes and flags under the new index. A source
        ' section that fails ValidarSeccion throws after the header and the earlier sections are
        ' already inserted.
        For Each sec In fuente.Secciones
            InsertarSeccionSql(fn, newId, sec, authId)
        Next
        ' Reloads from the database, so the returned sections carry their new ids.
        Return CargarEnNivel(fn, codDosier, idAsunto, idCliente, NivelPlantilla.Asunto)
    End Function

    ''' <summary>
    ''' Only the first live asunto-scoped index for the code is deleted; when none exists, nothing
    ''' happens.
    ''' </summary>
    Public Shared Sub EliminarOverrideAsunto(fn As Funciones, codDosier As String, idAsunto As Integer, authId As Integer)
        Dim idStr = fn.Consulta_string("SELECT id_dosier_indice AS id FROM DodoM_doc_dosier_indice
             WHERE f_eliminar IS NULL AND cod_dosier = '" & Esc(codDosier) & "'
               AND id_asunto = " & idAsunto & " LIMIT 1", "id")
        Dim idIdx As Integer
        If Integer.TryParse(idStr, idIdx) AndAlso idIdx > 0 Then
            ' Sections are stamped before the header, with the same user and time.
            fn.ejecutar_update("UPDATE DodoM_doc_dosier_seccion
                SET f_eliminar = NOW(), e_eliminar = " & authId & "
              WHERE f_eliminar IS NULL AND id_dosier_indice = " & idIdx)
            fn.ejecutar_update("UPDATE DodoM_doc_dosier_indice
                SET f_eliminar = NOW(), e_eliminar = " & authId & "
              WHERE id_dosier_indice = " & idIdx)
        End If
    End Sub

#End Region

#Region "CRUD de secciones (sobre un índice concreto)"

    ''' <summary>Inserta o actualiza una sección. Devuelve el id de la sección.</summary>
    Public Shared Function GuardarSeccion(fn As Funciones, idIndice As Integer, sec As DocumentoDosierIndice.Seccion, authId As Integer) As Integer
        ' A positive sec.Id means update, anything else means insert. Validation runs first, so
        ' the normalised Origen is what gets written.
        ValidarSeccion(sec)
        If sec.Id > 0 Then
            ' The WHERE limits the change to live sections of this index; if no row matches,
            ' nothing changes but sec.Id is still returned.
            fn.ejecutar_update("UPDATE DodoM_doc_dosier_seccion SET
                    orden = " & sec.Orden & ",
                    cod_seccion = '" & Esc(sec.Cod) & "',
                    titulo_indice = '" & Esc(sec.Titulo) & "',
                    origen = '" & Esc(sec.Origen.ToUpperInvariant()) & "',
                    cod_formato = " & SqlStrONull(sec.CodFormato) & ",
                    cod_generador = " & SqlStrONull(sec.CodGenerador) & ",
                    cod_plantilla = " & SqlStrONull(sec.CodPlantilla) & ",
                    id_tipo_fichero = " & SqlIntONull(sec.IdTipoFichero) & ",
                    standalone = " & If(sec.Standalone, 1, 0) & ",
                    obligatorio = " & If(sec.Obligatorio, 1, 0) & "
                 WHERE id_dosier_seccion = " & sec.Id & "
                   AND id_dosier_indice = " & idIndice & "
                   AND f_eliminar IS NULL")
            Return sec.Id
        End If
        Return InsertarSeccionSql(fn, idIndice, sec, authId)
    End Function

    Public Shared Sub EliminarSeccion(fn As Funciones, idSeccion As Integer, authId As Integer)
        ' Non-positive ids are ignored, and an already-deleted section keeps its original deletion
        ' stamp.
        If idSeccion <= 0 Then Return
        fn.ejecutar_update("UPDATE DodoM_doc_dosier_seccion
                SET f_eliminar = NOW(), e_eliminar = " & authId & "
              WHERE id_dosier_seccion = " & idSeccion & " AND f_eliminar IS NULL")
    End Sub

    ''' <summary>
    ''' Numbers sections from 1 in list order. Non-positive ids are skipped without using a number:
    ''' {12, 0, 9} gives 12 → 1 and 9 → 2. Ids that the WHERE excludes still use up a number.
    ''' </summary>
    Public Shared Sub ReordenarSecciones(fn As Funciones, idIndice As Integer, idsEnOrden As IList(Of Integer))
        If idsEnOrden Is Nothing Then Return
        Dim i As Integer = 1
        For Each id As Integer In idsEnOrden
            If id > 0 Then
                fn.ejecutar_update("UPDATE DodoM_doc_dosier_seccion SET orden = " & i & "
                  WHERE id_dosier_seccion = " & id & "
                    AND id_dosier_indice = " & idIndice & "
                    AND f_eliminar IS NULL")
                i += 1
            End If
        Next
    End Sub

#End Region

#Region "Helpers privados"

    ''' <summary>
    ''' Returns live sections sorted by orden; a Nothing table gives an empty list.
    ''' </summary>
    Private Shared Function CargarSecciones(fn As Funciones, idIndice As Integer) As List(Of Seccion)
        Dim lista As New List(Of Seccion)
        ' IFNULL turns NULL codes into "", matching the Seccion defaults and what SqlStrONull
        ' writes back as NULL.
        Dim dt As DataTable = fn.Consulta_datatable("SELECT id_dosier_seccion, orden, cod_seccion, titulo_indice, origen,
                    IFNULL(cod_formato,'') AS cod_formato,
                    IFNULL(cod_generador,'') AS cod_generador,
                    IFNULL(cod_plantilla,'') AS cod_plantilla,
                    id_tipo_fichero, standalone, obligatorio
             FROM DodoM_doc_dosier_seccion
             WHERE f_eliminar IS NULL AND id_dosier_indice = " & idIndice & "
             ORDER BY orden")
        If dt Is Nothing Then Return lista

        For Each r As DataRow In dt.Rows
            lista.Add(New Seccion With {
                .Id = Convert.ToInt32(r("id_dosier_seccion"), CultureInfo.InvariantCulture),
                .Orden = Convert.ToInt32(r("orden"), CultureInfo.InvariantCulture),
                .Cod = Texto(r, "cod_seccion"),
                .Titulo = Texto(r, "titulo_indice"),
                .Origen = Texto(r, "origen"),
                .CodFormato = Texto(r, "cod_formato"),
                .CodGenerador = Texto(r, "cod_generador"),
                .CodPlantilla = Texto(r, "cod_plantilla"),
                .IdTipoFichero = IntNulo(r, "id_tipo_fichero"),
                .Standalone = (Convert.ToInt32(r("standalone"), CultureInfo.InvariantCulture) = 1),
                .Obligatorio = (Convert.ToInt32(r("obligatorio"), CultureInfo.InvariantCulture) = 1)
            })
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Ignores sec.Id and always inserts, returning whatever ejecutar_insert returns. It validates
    ''' again so that the copies made by CrearOverrideAsunto are checked too.
    ''' </summary>
    Private Shared Function InsertarSeccionSql(fn As Funciones, idIndice As Integer, sec As DocumentoDosierIndice.Seccion, authId As Integer) As Integer
        ValidarSeccion(sec)
        Return fn.ejecutar_insert("INSERT INTO DodoM_doc_dosier_seccion
               (id_dosier_indice, orden, cod_seccion, titulo_indice, origen,
                cod_formato, cod_generador, cod_plantilla, id_tipo_fichero, standalone, obligatorio,
                e_crear, f_crear)
             VALUES (" & idIndice & ", " & sec.Orden & ",
                     '" & Esc(sec.Cod) & "', '" & Esc(sec.Titulo) & "',
                     '" & Esc(sec.Origen.ToUpperInvariant()) & "',
                     " & SqlStrONull(sec.CodFormato) & ",
                     " & SqlStrONull(sec.CodGenerador) & ",
                     " & SqlStrONull(sec.CodPlantilla) & ",
                     " & SqlIntONull(sec.IdTipoFichero) & ",
                     " & If(sec.Standalone, 1, 0) & ",
                     " & If(sec.Obligatorio, 1, 0) & ",
                     " & authId & ", NOW())")
    End Function

    ''' <summary>
    ''' Throws on the first broken rule and writes the normalised origin back into sec, changing the
    ''' caller's object.
    ''' </summary>
    Private Shared Sub ValidarSeccion(sec As DocumentoDosierIndice.Seccion)
        If sec Is Nothing Then Throw New ArgumentNullException(NameOf(sec))
        If String.IsNullOrWhiteSpace(sec.Cod) Then Throw New InvalidOperationException("Falta código de sección.")
        If String.IsNullOrWhiteSpace(sec.Titulo) Then Throw New InvalidOperationException("Falta título de índice.")
        Dim o = If(sec.Origen, "").Trim().ToUpperInvariant()
        If o <> "GENERAR" AndAlso o <> "UPLOAD" AndAlso o <> "VACIO" Then
            Throw New InvalidOperationException("Origen debe ser GENERAR, UPLOAD o VACIO.")
        End If
        sec.Origen = o
        ' UPLOAD sections need a positive file type id.
        If o = "UPLOAD" Then
            If Not sec.IdTipoFichero.HasValue OrElse sec.IdTipoFichero.Value <= 0 Then
                Throw New InvalidOperationException("Sección UPLOAD '" & sec.Cod & "': indique id_tipo_fichero del gestor.")
            End If
        End If
        ' GENERAR needs at least one of format or generator; VACIO has no extra requirement.
        If o = "GENERAR" AndAlso String.IsNullOrWhiteSpace(sec.CodFormato) AndAlso String.IsNullOrWhiteSpace(sec.CodGenerador) Then
            Throw New InvalidOperationException("Sección GENERAR '" & sec.Cod & "': indique cod_formato o cod_generador.")
        End If
    End Sub

    Private Shared Function Esc(s As String) As String
        ' Nothing becomes ""; backslashes are doubled and quotes doubled, so O'Brien becomes
        ' O''Brien.
        Return (If(s, "")).Replace("\", "\\").Replace("'", "''")
    End Function

    Private Shared Function SqlStrONull(s As String) As String
        ' Blank or whitespace-only text becomes SQL NULL; other text is trimmed and quoted.
        If String.IsNullOrWhiteSpace(s) Then Return "NULL"
        Return "'" & Esc(s.Trim()) & "'"
    End Function

    Private Shared Function SqlIntONull(v As Integer?) As String
        ' Zero and negative values are written as NULL, the same as a missing value.
        If Not v.HasValue OrElse v.Value <= 0 Then Return "NULL"
        Return v.Value.ToString(CultureInfo.InvariantCulture)
    End Function

    Private Shared Function IntNulo(r As DataRow, col As String) As Integer?
        ' A missing column and DBNull both give Nothing.
        If Not r.Table.Columns.Contains(col) OrElse IsDBNull(r(col)) Then Return Nothing
        Return Convert.ToInt32(r(col), CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Texto(r As DataRow, col As String) As String
        ' A missing column and DBNull both give ""; other values are trimmed.
        If Not r.Table.Columns.Contains(col) OrElse IsDBNull(r(col)) Then Return ""
        Return Convert.ToString(r(col)).Trim()
    End Function

#End Region

End Class
