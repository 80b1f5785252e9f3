' Holds one dosier template definition read from DodoM_doc_plantilla_xlsx, with its loose cells
' and its repeating band columns, and offers shared methods that read, copy, edit and soft-delete
' those rows through the Funciones object passed in. Loading picks one header row by level (obra,
' cliente or global) and then fills Celdas and Columnas from their own tables by the header id.
' CrearOverrideAsunto builds an obra-level copy from the cliente/global row.
' SubirFicheroComoPlantillaUpload stores a file and writes the resulting id_upload and path back
' into the header. At run time ResolverRutaFisica finds a local copy of the file, and Aplicar
' writes the resolved cell values into a working workbook.
Imports System.Globalization
Imports System.IO

''' <summary>
''' Plantilla de documento vinculada a DodoM_doc_plantilla_xlsx.
''' Las celdas (DodoM_doc_plantilla_celda) fijan datos sueltos en hoja + celda;
''' las columnas (DodoM_doc_plantilla_columna) definen la banda de datos
''' repetitivos. Independiente de Form1.
''' </summary>
Public Class DocumentoPlantillaXlsx

    ''' <summary>
    ''' Fallback id_tipo_fichero returned by ResolverIdTipoFicheroPlantilla when the tipos_ficheros
    ''' lookup yields nothing usable.
    ''' </summary>
    Public Const IdTipoFicheroPlantillaDosier As Integer = 101
    ''' <summary>
    ''' Carpeta RELATIVA en el gestor documental y en el servidor.
    ''' </summary>
    Public Const CarpetaPlantillasRelativa As String = "plantillas\dosier"
    ''' <summary>
    ''' Carpeta física en SOLVIREL donde dejar las plantillas .xlsx/.xlsm del dosier.
    ''' </summary>
    Public Const CarpetaPlantillasSolvirel As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\Plantillas\dosier"
    ''' <summary>Raiz del gestor documental en el servidor (descargas SFTP).</summary>
    Public Const CarpetaDescargasGestor As String = "C:\Gestor_Documental\Descargas\"

    ''' <summary>
    ''' Built-in code list used when the DodoM_doc_dato query fails or returns no rows. LITERAL and
    ''' VACIO are the two codes ResolverValor handles itself; the rest are looked up in the context
    ''' dictionary.
    ''' </summary>
    Private Shared ReadOnly CodigosDatoFallback() As String =
        {"TP", "LINEAS", "SISTEMA", "REV", "F_REV", "AREA",
         "TIPO_PRUEBA_ABREV", "TIPO_PRUEBA", "PRESS_DIS", "PRESS_PRUEBA",
         "MEDIO", "LITERAL", "VACIO"}

    ''' <summary>Codigos de dato aceptados por defecto.</summary>
    Public Shared ReadOnly Property CodigosDatoSoportados() As String()
        Get
            ' Returns the shared fallback array itself, not a copy, and never touches the
            ' database.
            Return CodigosDatoFallback
        End Get
    End Property

    ''' <summary>Lista codigos de DodoM_doc_dato activos para el combo.</summary>
    Public Shared Function ListarCodigosDato(ByVal fn As Funciones) As String()
        ' Any exception from the query falls back to the built-in list, so callers get an array
        ' and never Nothing.
        Try
            Dim dt As DataTable = fn.Consulta_datatable(
                "SELECT CONVERT(cod_dato USING latin1) AS cod_dato
                 FROM DodoM_doc_dato
                 WHERE f_eliminar IS NULL AND activo = 1
                 ORDER BY tipo, cod_dato")
            ' A missing or empty result also falls back. The ORDER BY sorts by tipo first, so
            ' codes of the same tipo stay together in the combo.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return CodigosDatoFallback
            ' Blank codes are dropped after the query. A table whose active rows are all blank
            ' therefore yields an empty array, not the fallback.
            Return dt.AsEnumerable().
                Select(Function(r) Convert.ToString(r("cod_dato"))).
                Where(Function(s) Not String.IsNullOrWhiteSpace(s)).
                ToArray()
        Catch
            Return CodigosDatoFallback
        End Try
    End Function

    Public Property Id As Integer
    Public Property Cod As String = ""
    Public Property Nombre As String = ""
    ''' <summary>
    ''' Held with backslashes in memory. Loading turns stored '/' into '\' and every write turns it
    ''' back, so a stored 'a/b.xlsx' becomes 'a\b.xlsx' here.
    ''' </summary>
    Public Property RutaRelativa As String = ""
    ''' <summary>
    ''' Id_upload en el gestor documental (gestorDocumental_gestion_upload).
    ''' Opcional: si es Nothing, se usa RutaRelativa como fallback.
    ''' </summary>
    Public Property IdUpload As Integer?
    ''' <summary>
    ''' Also serves as the band sheet when HojaDatos is blank (see HojaBanda).
    ''' </summary>
    Public Property HojaPdf As String = ""
    ''' <summary>Obra a la que va ligado el override (NULL = default cliente/global).</summary>
    Public Property IdAsunto As Integer?
    ''' <summary>
    ''' Together with IdAsunto this decides the level. NivelTexto reports obra when IdAsunto has a
    ''' value, cliente when only this one does, and global when both are null.
    ''' </summary>
    Public Property IdCliente As Integer?

    ''' <summary>
    ''' Filled by CargarCeldas in ascending orden; Aplicar writes the cells in that list order.
    ''' </summary>
    Public Property Celdas As New List(Of Celda)()

    ' -----------------------------------------------------------------------
    ' Banda de datos repetitivos.
    ' Define el rango de filas y columnas donde se pintan los datos.
    ' La capacidad = cuantas filas caben por pagina.
    ' -----------------------------------------------------------------------
    Public Property HojaDatos As String = ""
    ''' <summary>
    ''' A value of 0, which is the loading default for a null column, or a Fin below Inicio makes
    ''' FilasPorPagina 0 and so disables the band.
    ''' </summary>
    Public Property FilaDatosInicio As Integer   ' 1-based, primer fila donde se pinta banda
    Public Property FilaDatosFin As Integer      ' 1-based, inclusive
    ''' <summary>
    ''' Modo de overflow cuando el conjunto a pintar supera FilasPorPagina
    ''' ("PAGINAR" por defecto).
    ''' </summary>
    Public Property ModoDesborde As String = "PAGINAR"
    ''' <summary>
    ''' Filled by CargarColumnas in ascending orden. An empty list by itself makes TieneBanda false.
    ''' </summary>
    Public Property Columnas As New List(Of Columna)()

    ''' <summary>Hoja de la banda: HojaDatos o, si falta, HojaPdf.</summary>
    Public ReadOnly Property HojaBanda As String
        Get
            ' A whitespace-only HojaDatos counts as missing, and the returned name is trimmed in
            ' both branches.
            If Not String.IsNullOrWhiteSpace(HojaDatos) Then
                Return HojaDatos.Trim()
            Else
                ' If guards against a null HojaPdf, so the property returns an empty string
                ' instead of throwing when neither sheet is set.
                Return If(HojaPdf, "").Trim()
            End If
        End Get
    End Property

    Public ReadOnly Property FilasPorPagina As Integer
        Get
            ' Example: inicio 10 and fin 29 give 20 rows per page. Inicio 0, or fin 9 with inicio
            ' 10, gives 0.
            If FilaDatosInicio <= 0 OrElse FilaDatosFin < FilaDatosInicio Then
                Return 0
            Else
                Return FilaDatosFin - FilaDatosInicio + 1
            End If
        End Get
    End Property

    Public ReadOnly Property TieneBanda As Boolean
        Get
            ' All three conditions must hold. A band range with columns but no sheet name in
            ' either HojaDatos or HojaPdf still counts as no band.
            Return FilasPorPagina > 0 AndAlso Columnas.Count > 0 AndAlso HojaBanda <> ""
        End Get
    End Property

    Public ReadOnly Property NivelTexto As String
        Get
            ' The obra level takes priority, so a template with both ids set reports as obra, the
            ' same preference the load order uses.
            If IdAsunto.HasValue Then
                Return "obra (asunto " & IdAsunto.Value.ToString(CultureInfo.InvariantCulture) & ")"
            ElseIf IdCliente.HasValue Then
                Return "cliente (" & IdCliente.Value.ToString(CultureInfo.InvariantCulture) & ")"
            Else
                Return "global"
            End If
        End Get
    End Property

    ''' <summary>
    ''' One fixed-position value. Hoja and Ref name the target cell, CodDato picks a context key or
    ''' one of the special codes LITERAL and VACIO, and ValorFijo supplies the LITERAL text.
    ''' </summary>
    Public Class Celda
        Public Property Id As Integer
        Public Property Orden As Integer
        Public Property Hoja As String = ""
        Public Property Ref As String = ""
        Public Property CodDato As String = ""
        Public Property ValorFijo As String = ""
    End Class

    ''' <summary>
    ''' One column of the repeating band. Letra is the column letter, uppercased on load, and
    ''' CodDato and ValorFijo play the same roles as in Celda.
    ''' </summary>
    Public Class Columna
        Public Property Id As Integer
        Public Property Orden As Integer
        Public Property Letra As String = ""
        Public Property CodDato As String = ""
        Public Property ValorFijo As String = ""
    End Class

    ' ======================================================================
    ' LOAD / SAVE BD
    ' ======================================================================

    ''' <summary>Carga la plantilla con herencia global/cliente/asunto.</summary>
    Public Shared Function Cargar(ByVal fn As Funciones, ByVal codPlantilla As String,
                                  ByVal idAsunto As Integer, ByVal idCliente As Integer) As DocumentoPlantillaXlsx
        ' Passing Nothing for forzarAsunto selects full inheritance, so the most specific row
        ' among obra, cliente and global wins.
        Return CargarEnNivel(fn, codPlantilla, idAsunto, idCliente, Nothing)
    End Function

    ''' <summary>
    ''' Carga la plantilla de un nivel concreto.
    ''' - forzarAsunto = True  : solo la de ese id_asunto (nivel obra).
    ''' - forzarAsunto = False : solo la de cliente/global (nivel parametros),
    '''   aunque exista una de obra.
    ''' - forzarAsunto = Nothing: herencia (asunto -> cliente -> global).
    ''' </summary>
    Public Shared Function CargarEnNivel(ByVal fn As Funciones, ByVal codPlantilla As String,
                                         ByVal idAsunto As Integer, ByVal idCliente As Integer,
                                         ByVal forzarAsunto As Boolean?) As DocumentoPlantillaXlsx
        ' A blank code returns Nothing before any query is built.
        If String.IsNullOrWhiteSpace(codPlantilla) Then Return Nothing

        Dim condAsunto As String
        ' forzarAsunto is Boolean?, so comparing Nothing with True or False yields Nothing, which
        ' If treats as false. A Nothing argument therefore reaches the Else branch, the
        ' inheritance filter.
        If forzarAsunto = True Then
            condAsunto = " AND id_asunto = " & idAsunto
        ElseIf forzarAsunto = False Then
            condAsunto = " AND id_asunto IS NULL AND (id_cliente = " & idCliente & " OR id_cliente IS NULL)"
        Else
            condAsunto = " AND (id_asunto = " & idAsunto & " OR id_asunto IS NULL)" &
                         " AND (id_cliente = " & idCliente & " OR id_cliente IS NULL)"
        End If

        ' ORDER BY sorts on the IS NULL tests, which give 0 for set ids and 1 for nulls. Example
        ' with rows global (null, null), cliente (null, 7) and obra (42, 7): for asunto 42 and
        ' cliente 7, inheritance keeps all three rows and LIMIT 1 takes the obra row. With
        ' forzarAsunto False the obra row is filtered out and cliente beats global.
        Dim dt As DataTable = fn.Consulta_datatable(
            "SELECT id_doc_plantilla, cod_plantilla, nombre, ruta_relativa," &
            "       id_upload, IFNULL(hoja_pdf,'') AS hoja_pdf," &
            "       id_asunto, id_cliente," &
            "       IFNULL(hoja_datos,'') AS hoja_datos," &
            "       IFNULL(fila_datos_inicio,0) AS fila_datos_inicio," &
            "       IFNULL(fila_datos_fin,0) AS fila_datos_fin," &
            "       IFNULL(modo_desborde,'PAGINAR') AS modo_desborde" &
            "        FROM DodoM_doc_plantilla_xlsx" &
            "        WHERE f_eliminar IS NULL" &
            "          AND cod_plantilla = '" & Esc(codPlantilla) & "'" & condAsunto &
            "        ORDER BY (id_asunto IS NULL), (id_cliente IS NULL)" &
            "        LIMIT 1")
        ' No matching active row yields Nothing. CrearOverrideAsunto turns that into an exception
        ' when it looks for its base template.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing

        Dim r As DataRow = dt.Rows(0)
        ' The IFNULL defaults in the query give non-null text and numbers here. id_upload,
        ' id_asunto and id_cliente go through IntNulo so their nulls are kept. ModoDesborde is
        ' uppercased, so later checks can compare against upper-case literals.
        Dim p As New DocumentoPlantillaXlsx() With {
            .Id = Convert.ToInt32(r("id_doc_plantilla"), CultureInfo.InvariantCulture),
            .Cod = Convert.ToString(r("cod_plantilla")).Trim(),
            .Nombre = Convert.ToString(r("nombre")).Trim(),
            .RutaRelativa = Convert.ToString(r("ruta_relativa")).Trim().Replace("/"c, "\"c),
            .IdUpload = IntNulo(r, "id_upload"),
            .HojaPdf = Convert.ToString(r("hoja_pdf")).Trim(),
            .IdAsunto = IntNulo(r, "id_asunto"),
            .IdCliente = IntNulo(r, "id_cliente"),
            .HojaDatos = Convert.ToString(r("hoja_datos")).Trim(),
            .FilaDatosInicio = Convert.ToInt32(r("fila_datos_inicio"), CultureInfo.InvariantCulture),
            .FilaDatosFin = Convert.ToInt32(r("fila_datos_fin"), CultureInfo.InvariantCulture),
            .ModoDesborde = Convert.ToString(r("modo_desborde")).Trim().ToUpperInvariant()
        }
        ' Child rows are read only after the header, because both queries filter by the header id
        ' just stored in p.Id.
        p.Celdas.AddRange(CargarCeldas(fn, p.Id))
        p.Columnas.AddRange(CargarColumnas(fn, p.Id))
        Return p
    End Function

    Private Shared Function CargarColumnas(ByVal fn As Funciones, ByVal idPlantilla As Integer) As List(Of Columna)
        Dim res As New List(Of Columna)
        Try
            ' Unlike CargarCeldas, this query runs inside a Try and through the _sin_aviso
            ' variant. Any failure leaves the list empty, so the template simply has no band
            ' columns.
            Dim dt As DataTable = fn.Consulta_datatable_sin_aviso(
                "SELECT id_doc_plantilla_columna, orden, columna, cod_dato," &
                "       IFNULL(valor_fijo,'') AS valor_fijo" &
                " FROM DodoM_doc_plantilla_columna" &
                " WHERE f_eliminar IS NULL AND id_doc_plantilla = " & idPlantilla &
                " ORDER BY orden", 30)
            ' A Nothing table returns the empty list.
            If dt Is Nothing Then Return res
            For Each r As DataRow In dt.Rows
                res.Add(New Columna() With {
                    .Id = Convert.ToInt32(r("id_doc_plantilla_columna"), CultureInfo.InvariantCulture),
                    .Orden = Convert.ToInt32(r("orden"), CultureInfo.InvariantCulture),
                    .Letra = Convert.ToString(r("columna")).Trim().ToUpperInvariant(),
                    .CodDato = Convert.ToString(r("cod_dato")).Trim().ToUpperInvariant(),
                    .ValorFijo = Convert.ToString(r("valor_fijo")).Trim()
                })
            Next
        Catch
            ' tabla todavia no creada: devolvemos lista vacia.
        End Try
        Return res
    End Function

    ''' <summary>¿Existe ya un override de obra para (plantilla, asunto)?</summary>
    Public Shared Function ExisteOverrideAsunto(ByVal fn As Funciones,
                                                ByVal codPlantilla As String,
                                                ByVal idAsunto As Integer) As Boolean
        ' n stays 0 when the returned text does not parse, so a failed or empty count reads as no
        ' override.
        Dim n As Integer = 0
        Integer.TryParse(fn.Consulta_string(
            "SELECT COUNT(*) AS n FROM DodoM_doc_plantilla_xlsx" &
             " WHERE f_eliminar IS NULL AND cod_plantilla = '" & Esc(codPlantilla) & "'" &
             "   AND id_asunto = " & idAsunto, "n"), n)
        Return n > 0
    End Function

    ''' <summary>
    ''' Crea un override de obra (fila con id_asunto + id_cliente) copiando la
    ''' base efectiva (cliente o global) y sus celdas.
    ''' Devuelve la plantilla de obra cargada. Si ya existia, no duplica.
    ''' </summary>
    Public Shared Function CrearOverrideAsunto(ByVal fn As Funciones,
                                               ByVal codPlantilla As String,
                                               ByVal idAsunto As Integer,
                                               ByVal idCliente As Integer,
                                               ByVal authId As Integer) As DocumentoPlantillaXlsx
        ' If an obra row already exists, it is reloaded at obra level and returned and nothing is
        ' created, so repeated calls do not duplicate rows.
        If ExisteOverrideAsunto(fn, codPlantilla, idAsunto) Then
            Return CargarEnNivel(fn, codPlantilla, idAsunto, idCliente, True)
        End If

        ' forzarAsunto False loads only the cliente or global row, so the copy source is never an
        ' existing obra row.
        Dim baseP As DocumentoPlantillaXlsx =
            CargarEnNivel(fn, codPlantilla, idAsunto, idCliente, False)
        If baseP Is Nothing Then
            Throw New InvalidOperationException("No hay plantilla de cliente/global '" & codPlantilla & "' desde la que copiar.")
        End If

        ' The suffix is added once. A base name that already contains '(obra)' in any letter case
        ' stays as is, and 'Dosier' becomes 'Dosier (obra)'.
        Dim nombre As String = baseP.Nombre
        If nombre.IndexOf("(obra)", StringComparison.OrdinalIgnoreCase) < 0 Then
            nombre &= " (obra)"
        End If

        ' A missing or non-positive IdUpload is written as NULL, and the obra row then relies on
        ' ruta_relativa.
        Dim idUpSql As String = If(baseP.IdUpload.HasValue AndAlso baseP.IdUpload.Value > 0,
            baseP.IdUpload.Value.ToString(CultureInfo.InvariantCulture), "NULL")

        ' The header fields are copied together with hoja_datos, the band rows and
        ' modo_desborde; the columns of the base are copied after the insert.
        Dim nuevoId As Integer =
            fn.ejecutar_insert("INSERT INTO DodoM_doc_plantilla_xlsx" &
                   "        (cod_plantilla, id_asunto, id_cliente, nombre, ruta_relativa," &
                   "         id_upload, hoja_pdf, hoja_datos, fila_datos_inicio, fila_datos_fin, modo_desborde, e_crear, f_crear)" &
                   "        VALUES ('" & Esc(codPlantilla) & "'," & idAsunto & "," & idCliente & "," &
                   "                '" & Esc(nombre) & "', '" & Esc(baseP.RutaRelativa.Replace("\"c, "/"c)) & "'," &
                   "                " & idUpSql & "," &
                   "                " & SqlStrONull(baseP.HojaPdf) & "," & SqlStrONull(baseP.HojaDatos) & "," &
                   "                " & baseP.FilaDatosInicio & "," & baseP.FilaDatosFin & "," &
                   "                '" & Esc(baseP.ModoDesborde) & "'," & authId & ", NOW())")
        ' A non-positive id from the insert counts as failure and stops the method before any
        ' child row is copied.
        If nuevoId <= 0 Then
            Throw New InvalidOperationException("No se pudo crear la plantilla de obra.")
        End If

        ' Copia cada celda de la base al nuevo override.
        For Each cb As Celda In baseP.Celdas
            ' InsertarCeldaSql validates each copy. A base cell missing hoja, celda or cod_dato
            ' therefore throws after the header row and any earlier cells are already inserted.
            InsertarCeldaSql(fn, nuevoId, cb, authId)
        Next

        ' Copia cada columna de la banda de la base al nuevo override.
        For Each col As Columna In baseP.Columnas
            ' Column copies keep orden, letter, code and fixed value. A blank ValorFijo is stored
            ' as NULL through SqlStrONull.
            fn.ejecutar_insert(
                "INSERT INTO DodoM_doc_plantilla_columna" &
                "        (id_doc_plantilla, orden, columna, cod_dato, valor_fijo)" &
                "        VALUES (" & nuevoId & ", " & col.Orden & "," &
                "                '" & Esc(col.Letra) & "', '" & Esc(col.CodDato) & "'," &
                "                " & SqlStrONull(col.ValorFijo) & ")")
        Next

        ' Reloading at forced obra level returns the row just created, together with its copied
        ' cells and columns, as read back from the database.
        Return CargarEnNivel(fn, codPlantilla, idAsunto, idCliente, True)
    End Function

    ''' <summary>Desvincula la obra del override (borrado logico plantilla + celdas).</summary>
    Public Shared Sub EliminarOverrideAsunto(ByVal fn As Funciones,
                                             ByVal codPlantilla As String,
                                             ByVal idAsunto As Integer,
                                             ByVal authId As Integer)
        ' Only the first active obra row for this code and asunto is located. If none exists or
        ' the id does not parse, nothing is changed.
        Dim idRef As Integer = 0
        If Not Integer.TryParse(fn.Consulta_string(
            "SELECT id_doc_plantilla AS id FROM DodoM_doc_plantilla_xlsx" &
             " WHERE f_eliminar IS NULL AND cod_plantilla = '" & Esc(codPlantilla) & "'" &
             "   AND id_asunto = " & idAsunto & " LIMIT 1", "id"), idRef) OrElse idRef <= 0 Then
            Exit Sub
        End If
        ' Cells are soft-deleted before the header, with the same user and time stamp. Only rows
        ' that are still active are touched.
        fn.ejecutar_update("UPDATE DodoM_doc_plantilla_celda" &
                           "        SET f_eliminar = NOW(), e_eliminar = " & authId &
                           "      WHERE f_eliminar IS NULL AND id_doc_plantilla = " & idRef)
        ' Once the obra row is deleted, the inheritance in CargarEnNivel falls back to the cliente
        ' or global template for this asunto.
        fn.ejecutar_update("UPDATE DodoM_doc_plantilla_xlsx" &
                           "        SET f_eliminar = NOW(), e_eliminar = " & authId &
                           "      WHERE id_doc_plantilla = " & idRef)
    End Sub

    ''' <summary>Inserta o actualiza una celda de la plantilla.</summary>
    Public Shared Function GuardarCelda(ByVal fn As Funciones, ByVal idPlantilla As Integer,
                                        ByVal cel As Celda, ByVal authId As Integer) As Integer
        ' Validation runs first and also uppercases CodDato in the object passed in, so the
        ' caller's Celda is changed even if the write later fails.
        ValidarCelda(cel)
        ' A positive Id means update. The WHERE clause also requires the cell to belong to
        ' idPlantilla and to be active, so a mismatched id updates no row.
        If cel.Id > 0 Then
            fn.ejecutar_update(
                "UPDATE DodoM_doc_plantilla_celda SET" &
                "        orden = " & cel.Orden & "," &
                "        hoja = '" & Esc(cel.Hoja) & "'," &
                "        celda = '" & Esc(cel.Ref) & "'," &
                "        cod_dato = '" & Esc(cel.CodDato.ToUpperInvariant()) & "'," &
                "        valor_fijo = " & SqlStrONull(cel.ValorFijo) & "" &
                "     WHERE id_doc_plantilla_celda = " & cel.Id &
                "       AND id_doc_plantilla = " & idPlantilla &
                "       AND f_eliminar IS NULL")
            ' The incoming Id is returned whether or not a row matched.
            Return cel.Id
        End If
        ' An Id of zero or less inserts a new row. The result is whatever ejecutar_insert returns,
        ' which CrearOverrideAsunto treats as the new id.
        Return InsertarCeldaSql(fn, idPlantilla, cel, authId)
    End Function

    ''' <summary>Borrado logico de una celda.</summary>
    Public Shared Sub EliminarCelda(ByVal fn As Funciones, ByVal idCelda As Integer, ByVal authId As Integer)
        ' Non-positive ids are ignored. Deleting a cell that is already deleted changes nothing
        ' because of the f_eliminar filter.
        If idCelda <= 0 Then Exit Sub
        fn.ejecutar_update(
            "UPDATE DodoM_doc_plantilla_celda" &
            "        SET f_eliminar = NOW(), e_eliminar = " & authId &
            "      WHERE id_doc_plantilla_celda = " & idCelda &
            "        AND f_eliminar IS NULL")
    End Sub

    ''' <summary>Reordena (reasigna Orden secuencial) segun una lista de ids en el orden deseado.</summary>
    Public Shared Sub ReordenarCeldas(ByVal fn As Funciones, ByVal idPlantilla As Integer, ByVal idsEnOrden As IList(Of Integer))
        If idsEnOrden Is Nothing Then Exit Sub
        ' Numbering starts at 1 and advances only for processed ids, so {5, 0, 9} gives cell 5
        ' orden 1 and cell 9 orden 2.
        Dim i As Integer = 1
        For Each id As Integer In idsEnOrden
            If id <= 0 Then Continue For
            fn.ejecutar_update(
                "UPDATE DodoM_doc_plantilla_celda SET orden = " & i &
                "        WHERE id_doc_plantilla_celda = " & id &
                "          AND id_doc_plantilla = " & idPlantilla &
                "          AND f_eliminar IS NULL")
            i += 1
        Next
    End Sub

    ''' <summary>
    ''' Actualiza hoja_pdf y ruta_relativa en la cabecera. idUpload es opcional:
    ''' si se pasa (>0), fija id_upload en gestorDocumental;
    ''' si se pasa <c>0</c> lo pone a NULL; si no se pasa, deja la columna
    ''' tal como esta.
    ''' </summary>
    Public Shared Sub ActualizarMeta(ByVal fn As Funciones, ByVal idPlantilla As Integer,
                                     ByVal hojaPdf As String, ByVal rutaRelativa As String,
                                     Optional ByVal idUpload As Integer? = Nothing)
        ' extra stays empty when idUpload is Nothing, which leaves id_upload out of the SET list.
        ' A value of 0 or less writes NULL, and a positive value is written in invariant digits.
        Dim extra As String = ""
        If idUpload.HasValue Then
            If idUpload.Value > 0 Then
                extra = ", id_upload = " & idUpload.Value.ToString(CultureInfo.InvariantCulture)
            Else
                extra = ", id_upload = NULL"
            End If
        End If
        ' hoja_pdf is always rewritten, with a blank value becoming NULL, so callers must pass the
        ' current sheet to keep it. The path is stored with '/' separators.
        fn.ejecutar_update(
            "UPDATE DodoM_doc_plantilla_xlsx SET" &
            "        hoja_pdf = " & SqlStrONull(hojaPdf) & "," &
            "        ruta_relativa = '" & Esc((rutaRelativa & "").Replace("\"c, "/"c)) & "'" & extra & "" &
            "     WHERE id_doc_plantilla = " & idPlantilla &
            "       AND f_eliminar IS NULL")
    End Sub

    ''' <summary>Extensiones permitidas para plantilla de dosier (Excel y Word).</summary>
    Public Shared Function ExtensionesPlantillaPermitidas() As String()
        ' Creates a new array on each call. The entries are lower-case with a leading dot,
        ' matching the lower-cased Path.GetExtension values they are compared with.
        Return New String() {".xlsx", ".xlsm", ".xls", ".docx", ".doc"}
    End Function

    Public Shared Function EsPlantillaExcel(ByVal rutaONombre As String) As Boolean
        ' Null input is treated as an empty string. The test ignores letter case, so 'A.XLSM'
        ' counts as Excel.
        Dim ext As String = Path.GetExtension(If(rutaONombre, "")).ToLowerInvariant()
        Return ext = ".xlsx" OrElse ext = ".xlsm" OrElse ext = ".xls"
    End Function

    Public Shared Function EsPlantillaWord(ByVal rutaONombre As String) As Boolean
        Dim ext As String = Path.GetExtension(If(rutaONombre, "")).ToLowerInvariant()
        Return ext = ".docx" OrElse ext = ".doc"
    End Function

    ''' <summary>Resuelve el id_tipo_fichero 'Plantilla_dosier' (101 por defecto).</summary>
    Public Shared Function ResolverIdTipoFicheroPlantilla(ByVal fn As Funciones) As Integer
        ' Any exception, unparsable text or non-positive id falls through to the constant default.
        Try
            Dim v As Integer
            ' When several rows share the name, the highest id_tipo_fichero is chosen.
            If Integer.TryParse(fn.Consulta_string(
                "SELECT id_tipo_fichero AS id FROM tipos_ficheros" &
                 " WHERE CONVERT(tipo_fichero USING latin1) = 'Plantilla_dosier'" &
                 " ORDER BY id_tipo_fichero DESC LIMIT 1", "id"), v) AndAlso v > 0 Then
                Return v
            End If
        Catch
        End Try
        Return IdTipoFicheroPlantillaDosier
    End Function

    ''' <summary>
    ''' Sube el fichero plantilla al gestor documental (solo SFTP, sin ficheros_circuito)
    ''' y vincula el id_upload en DodoM_doc_plantilla_xlsx. Devuelve el id_upload.
    ''' </summary>
    Public Shared Function SubirFicheroComoPlantillaUpload(ByVal fn As Funciones,
                                                            ByVal asunto As Integer,
                                                            ByVal authId As Integer,
                                                            ByVal idCliente As Integer,
                                                            ByVal idPlantilla As Integer,
                                                            ByVal rutaOrigen As String,
                                                            ByVal codPlantilla As String,
                                                            ByVal hojaPdfActual As String) As Integer
        ' The checks run in this order: file present, allowed extension, then a positive template
        ' id. Each failure throws before anything is uploaded.
        If String.IsNullOrWhiteSpace(rutaOrigen) OrElse Not File.Exists(rutaOrigen) Then
            Throw New FileNotFoundException("No se encuentra el fichero de plantilla.", rutaOrigen)
        End If

        Dim ext As String = Path.GetExtension(rutaOrigen).ToLowerInvariant()
        If Array.IndexOf(ExtensionesPlantillaPermitidas(), ext) < 0 Then
            Throw New InvalidOperationException("Formato no admitido. Use Excel (.xlsx, .xlsm, .xls) o Word (.docx, .doc).")
        End If

        If idPlantilla <= 0 Then Throw New InvalidOperationException("No hay plantilla BD a la que vincular el fichero.")

        ' GestorDocumental receives its ids as invariant strings. The file type comes from the
        ' lookup or from the constant default.
        Dim idTipoFichero As Integer = ResolverIdTipoFicheroPlantilla(fn)
        Dim gd As New GestorDocumental(asunto.ToString(CultureInfo.InvariantCulture),
                                       authId.ToString(CultureInfo.InvariantCulture),
                                       idCliente.ToString(CultureInfo.InvariantCulture),
                                       idTipoFichero.ToString(CultureInfo.InvariantCulture))

        ' A non-positive result counts as a failed upload and stops the method before the header
        ' is touched.
        Dim idUpload As Integer = gd.subir_documento_solo_uploads(rutaOrigen)
        If idUpload <= 0 Then
            Throw New IOException("El gestor documental no devolvio id_upload al subir la plantilla.")
        End If

        ' Ruta: "{cod}_{nombre_local}{ext}"
        Dim codSeguro As String = LimpiarNombreArchivo(If(codPlantilla, "PLANTILLA").Trim())
        ' A null code becomes PLANTILLA before cleaning, and so does a code that is empty after
        ' trimming.
        If codSeguro = "" Then codSeguro = "PLANTILLA"
        ' The local file name is cleaned the same way and defaults to 'plantilla' when empty.
        Dim nombreLocal As String = LimpiarNombreArchivo(Path.GetFileNameWithoutExtension(rutaOrigen))
        If nombreLocal = "" Then nombreLocal = "plantilla"
        ' Example: code 'DOS 1' and source file 'Mi plantilla.xlsx' give
        ' 'DOS_1_Mi_plantilla.xlsx'. Only a file name is stored, with no folder.
        Dim rutaGestor As String = (codSeguro & "_" & nombreLocal & ext).Replace("\"c, "/"c)

        ' Passes the new positive id, so ActualizarMeta sets id_upload. It also passes
        ' hojaPdfActual, because hoja_pdf is always rewritten there.
        ActualizarMeta(fn, idPlantilla, hojaPdfActual, rutaGestor, idUpload)

        ' Vincula el upload con la plantilla (tabla pivote).
        Try
            ' Failures of the pivot insert are swallowed. The header already points at the upload
            ' by this point, so the returned id is still valid.
            fn.ejecutar_insert(
                "INSERT INTO DodoM_uploads_plantilla_dosier" &
                "        (id_upload, id_doc_plantilla, e_crear, f_crear)" &
                "        VALUES (" & idUpload.ToString(CultureInfo.InvariantCulture) & "," & idPlantilla.ToString(
                    CultureInfo.InvariantCulture) & "," & authId.ToString(CultureInfo.InvariantCulture) & ", NOW())")
        Catch
            ' Ya vinculado o tabla no disponible; no es fatal.
        End Try

        Return idUpload
    End Function

    ''' <summary>
    ''' Resuelve la ruta física de la plantilla en servidor.
    ''' 1) Si hay id_upload, descarga del gestor documental por SFTP a C:\Gestor_Documental\Descargas\.
    ''' 2) Fallback local: SOLVIREL, base de la app y carpetas superiores.
    ''' Devuelve "" si no encuentra el fichero.
    ''' </summary>
    Public Function ResolverRutaFisica(Optional ByVal fn As Funciones = Nothing,
                                       Optional ByVal asunto As Integer = 0,
                                       Optional ByVal authId As Integer = 0,
                                       Optional ByVal idCliente As Integer = 0) As String
        ' 1) Desde el gestor documental (SFTP)
        If IdUpload.HasValue AndAlso IdUpload.Value > 0 AndAlso fn IsNot Nothing Then
            ' The SFTP step runs only with a positive IdUpload and a non-null fn. Any exception
            ' drops through to the local search.
            Try
                ' Looks up a ruta through an active upload row of the plantilla file type, and
                ' uses a fixed rutas row as a second choice when that returns nothing.
                Dim ruta As String = fn.Consulta_string(
                    "SELECT r.ruta FROM rutas r" &
                     " INNER JOIN gestorDocumental_gestion_upload g ON g.id_ruta = r.id_ruta" &
                     " WHERE g.f_eliminar IS NULL" &
                     "   AND g.id_tipo_fichero = " & ResolverIdTipoFicheroPlantilla(fn).ToString(CultureInfo.InvariantCulture) &
                     " LIMIT 1", "ruta")
                If String.IsNullOrWhiteSpace(ruta) Then
                    ruta = fn.Consulta_string("SELECT ruta FROM rutas WHERE id_ruta = 15 LIMIT 1", "ruta")
                End If
                ' Without any ruta the download is skipped and the local candidates are tried.
                If Not String.IsNullOrWhiteSpace(ruta) Then
                    Dim gd As New GestorDocumental(asunto.ToString(CultureInfo.InvariantCulture),
                                                   authId.ToString(CultureInfo.InvariantCulture),
                                                   idCliente.ToString(CultureInfo.InvariantCulture),
                                                   ResolverIdTipoFicheroPlantilla(fn).ToString(CultureInfo.InvariantCulture))
                    ' IdUpload is passed as a string. The returned path is accepted only if the
                    ' file exists on disk.
                    Dim local As String = gd.DescargarArchivoDesdeSFTP(ruta, IdUpload.Value.ToString(CultureInfo.InvariantCulture), CarpetaDescargasGestor)
                    If Not String.IsNullOrWhiteSpace(local) AndAlso File.Exists(local) Then Return local
                End If
            Catch
                ' Fallback local abajo.
            End Try
        End If

        ' 2) Fallback local en SOLVIREL / deployment.
        Dim rutaRel As String = (RutaRelativa & "").Trim().Replace("/"c, "\"c)
        ' With no relative path there is no local fallback, and the empty string signals that
        ' nothing was found.
        If rutaRel = "" Then Return ""
        Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
        ' The first candidate uses only the file name. The others keep the full relative path.
        Dim nombrePlantilla As String = Path.GetFileName(rutaRel)
        ' The first existing candidate wins. Example: RutaRelativa 'dosier/A.xlsx' first tries
        ' A.xlsx in the dosier folder, then dosier\A.xlsx under the plantillas folder, then under
        ' the app base directory, and then two and three levels above it.
        Dim candidatos As New List(Of String) From {
            Path.Combine(CarpetaPlantillasSolvirel, nombrePlantilla),
            Path.Combine("C:\Solvirel_dodom\Control_Calidad\Circuitos\Plantillas", rutaRel),
            Path.Combine(baseDir, rutaRel),
            Path.GetFullPath(Path.Combine(baseDir, "..", "..", rutaRel)),
            Path.GetFullPath(Path.Combine({baseDir, "..", "..", "..", rutaRel}))
        }
        ' File.Exists sits inside a Try, so a problem with one candidate only skips that
        ' candidate.
        For Each c As String In candidatos
            Try
                If File.Exists(c) Then Return c
            Catch
            End Try
        Next
        ' The not-found result is an empty string, not Nothing.
        Return ""
    End Function

    ''' <summary>
    ''' Replaces each character that is invalid in file names, and each space, with an underscore.
    ''' Null input becomes an empty string.
    ''' </summary>
    Private Shared Function LimpiarNombreArchivo(ByVal s As String) As String
        Dim limpio As String = (s & "").Trim()
        For Each ch As Char In Path.GetInvalidFileNameChars()
            limpio = limpio.Replace(ch, "_"c)
        Next
        Return limpio.Replace(" "c, "_"c)
    End Function

    ' ======================================================================
    ' APLICAR (escribe `contexto` en la copia de trabajo .xlsx)
    ' ======================================================================
    Public Sub Aplicar(ByVal rutaXlsxTrabajo As String,
                       ByVal contexto As IDictionary(Of String, Object))
        ' Using disposes the editor even if a write throws. Guardar is reached only after every
        ' cell has been written.
        Using ed As New DocumentoXlsxEditor(rutaXlsxTrabajo)
            ' Cells are written in list order, which is ascending orden from the load. Each value
            ' comes from ResolverValor.
            For Each c As Celda In Celdas
                Dim val As Object = ResolverValor(c, contexto)
                ed.Escribir(c.Hoja, c.Ref, val)
            Next
            ed.Guardar()
        End Using
    End Sub

    ' ======================================================================
    ' PRIVADOS
    ' ======================================================================
    Private Shared Function CargarCeldas(ByVal fn As Funciones, ByVal idPlantilla As Integer) As List(Of Celda)
        Dim res As New List(Of Celda)
        ' Unlike CargarColumnas there is no Try here, so a query exception propagates to
        ' CargarEnNivel and its callers.
        Dim dt As DataTable = fn.Consulta_datatable(
            "SELECT id_doc_plantilla_celda, orden, hoja, celda, cod_dato," &
            "       IFNULL(valor_fijo,'') AS valor_fijo" &
            "        FROM DodoM_doc_plantilla_celda" &
            "        WHERE f_eliminar IS NULL AND id_doc_plantilla = " & idPlantilla &
            "        ORDER BY orden")
        ' A Nothing table yields an empty list rather than an error.
        If dt Is Nothing Then Return res
        For Each r As DataRow In dt.Rows
            res.Add(New Celda() With {
                .Id = Convert.ToInt32(r("id_doc_plantilla_celda"), CultureInfo.InvariantCulture),
                .Orden = Convert.ToInt32(r("orden"), CultureInfo.InvariantCulture),
                .Hoja = Convert.ToString(r("hoja")).Trim(),
                .Ref = Convert.ToString(r("celda")).Trim(),
                .CodDato = Convert.ToString(r("cod_dato")).Trim().ToUpperInvariant(),
                .ValorFijo = Convert.ToString(r("valor_fijo")).Trim()
            })
        Next
        Return res
    End Function

    ''' <summary>
    ''' Validates again here, because CrearOverrideAsunto reaches this path without going through
    ''' GuardarCelda.
    ''' </summary>
    Private Shared Function InsertarCeldaSql(ByVal fn As Funciones, ByVal idPlantilla As Integer,
                                             ByVal cel As Celda, ByVal authId As Integer) As Integer
        ValidarCelda(cel)
        Return fn.ejecutar_insert(
            "INSERT INTO DodoM_doc_plantilla_celda" &
            "        (id_doc_plantilla, orden, hoja, celda, cod_dato, valor_fijo, e_crear, f_crear)" &
            "        VALUES (" & idPlantilla & ", " & cel.Orden & "," &
            "                '" & Esc(cel.Hoja) & "', '" & Esc(cel.Ref) & "'," &
            "                '" & Esc(cel.CodDato.ToUpperInvariant()) & "'," &
            "                " & SqlStrONull(cel.ValorFijo) & "," &
            "                " & authId & ", NOW())")
    End Function

    ''' <summary>
    ''' Rules: the cell is non-null; Hoja, Ref and CodDato are non-blank; and LITERAL needs a
    ''' non-blank ValorFijo. The first broken rule throws.
    ''' </summary>
    Private Shared Sub ValidarCelda(ByVal cel As Celda)
        If cel Is Nothing Then Throw New ArgumentNullException(NameOf(cel))
        If String.IsNullOrWhiteSpace(cel.Hoja) Then Throw New InvalidOperationException("Falta nombre de hoja.")
        If String.IsNullOrWhiteSpace(cel.Ref) Then Throw New InvalidOperationException("Falta celda (p.ej. G17).")
        If String.IsNullOrWhiteSpace(cel.CodDato) Then Throw New InvalidOperationException("Falta cod_dato.")
        ' Normalises the code in place, so ' literal ' becomes 'LITERAL'. This happens before the
        ' LITERAL check, so any letter case matches.
        cel.CodDato = cel.CodDato.Trim().ToUpperInvariant()
        If cel.CodDato = "LITERAL" AndAlso String.IsNullOrWhiteSpace(cel.ValorFijo) Then
            Throw New InvalidOperationException("LITERAL requiere valor_fijo.")
        End If
    End Sub

    ''' <summary>
    ''' LITERAL gives ValorFijo and VACIO gives an empty string. Any other code is looked up in
    ''' contexto by its upper-case CodDato. A missing dictionary, a missing key or a null value all
    ''' give an empty string.
    ''' </summary>
    Private Shared Function ResolverValor(ByVal c As Celda,
                                          ByVal contexto As IDictionary(Of String, Object)) As Object
        Select Case c.CodDato
            Case "LITERAL" : Return c.ValorFijo
            Case "VACIO" : Return ""
            Case Else
                If contexto Is Nothing Then Return ""
                Dim v As Object = Nothing
                ' Key matching follows the dictionary's own comparer, so a case-sensitive
                ' dictionary needs upper-case keys.
                If contexto.TryGetValue(c.CodDato, v) Then Return If(v, "")
                Return ""
        End Select
    End Function

    Private Shared Function Esc(ByVal s As String) As String
        ' Null becomes an empty string, and each single quote is doubled, so it's becomes it''s
        ' inside an SQL literal.
        Return (s & "").Replace("'", "''")
    End Function

    Private Shared Function SqlStrONull(ByVal s As String) As String
        ' Blank or null text becomes the SQL keyword NULL. Other text is trimmed, escaped and
        ' quoted, so ' Hoja1 ' gives 'Hoja1'.
        If String.IsNullOrWhiteSpace(s) Then Return "NULL"
        Return "'" & Esc(s.Trim()) & "'"
    End Function

    Private Shared Function IntNulo(ByVal r As DataRow, ByVal col As String) As Integer?
        ' Returns Nothing both when the column is absent from the result and when its value is
        ' DBNull.
        If Not r.Table.Columns.Contains(col) OrElse IsDBNull(r(col)) Then Return Nothing
        Return Convert.ToInt32(r(col), CultureInfo.InvariantCulture)
    End Function
End Class
