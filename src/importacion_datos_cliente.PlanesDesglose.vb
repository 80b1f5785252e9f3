' Builds one import plan per line of a stored file: the file's data is read into memory in a
' single query and each row is turned into proposed DML operations, grouped by destination table.
' When the fast IDs mode is on, the method first works out which columns of the IDs control table
' to project and keeps only those that exist. It then joins the control CSV table to that IDs
' table; otherwise it joins breakdown values to the breakdown header. For each row, mapped source
' columns become destination values, either converted from the source or taken from an already
' resolved `ids__` column. Each operation is then passed through three post-processing helpers
' before it is added to the row's plan. Two small shared helpers recognise FECHA_ETAPA fields and
' tramos table names.
Imports System.Globalization
Imports System.Text
Imports MySqlConnector

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Construye planes DML por fichero (cabecera) cargando el desglose completo en memoria.
    ''' </summary>
    Public Function ConstruirPlanesImportacionPorFichero(idFichero As Long,
                                                        ctx As LorneRelMapeoCargaContexto) As List(Of LorneRelPlanFilaImportacion)
        Dim salida As New List(Of LorneRelPlanFilaImportacion)
        ' A null context or a non-positive id returns an empty list, not Nothing, and UltimoError
        ' is left as it was.
        If ctx Is Nothing OrElse idFichero <= 0 Then Return salida
        ' The error is cleared only after validation, so the check after table-name resolution can
        ' tell whether a helper already wrote its own message.
        UltimoError = ""
        Try
            ' If the connection cannot open, the exception message goes to UltimoError and an
            ' empty list is returned, so no partial plans are produced.
            _cnx.AbrirConexion(True)
        Catch ex As Exception
            UltimoError = ex.Message
            Return salida
        End Try
        ' The mode flag is read once, so the query shape and the per-row logic below use the same
        ' mode for the whole run.
        Dim usarIdsRapido As Boolean = UsarNuevoProcesoControlIdsRapido
        Dim tablaCsvControl As String = ""
        Dim tablaIdsControl As String = ""
        Dim columnasIdsEnCsvControl As List(Of String) = New List(Of String)()
        ' The case-insensitive set makes candidate ID columns contributed by several destinations
        ' collapse into one. Each destination adds its CampoTablaIds, the preferred candidates
        ' derived from it and each auxiliary key. Names that fail EsIdentificadorSqlSeguro are
        ' dropped because they are later concatenated into SQL between backticks.
        Dim columnasIdsSet As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If ctx IsNot Nothing AndAlso ctx.DestinosPorCampo IsNot Nothing Then
            For Each kvp In ctx.DestinosPorCampo
                If kvp.Value Is Nothing Then Continue For
                For Each dest In kvp.Value
                    If dest Is Nothing Then Continue For
                    Dim idPrincipal As String = If(dest.CampoTablaIds, "").Trim()
                    If idPrincipal.Length > 0 AndAlso EsIdentificadorSqlSeguro(idPrincipal) Then
                        columnasIdsSet.Add(idPrincipal)
                        For Each candidato In ObtenerCandidatosColumnaIdsPreferente(idPrincipal)
                            If candidato.Length > 0 AndAlso EsIdentificadorSqlSeguro(candidato) Then
                                columnasIdsSet.Add(candidato)
                            End If
                        Next
                    End If

                    If dest.ClavesDestinoAuxiliares IsNot Nothing Then
                        For Each claveAux In dest.ClavesDestinoAuxiliares
                            Dim nombreAux As String = If(claveAux, "").Trim()
                            If nombreAux.Length = 0 OrElse Not EsIdentificadorSqlSeguro(nombreAux) Then Continue For

                            Dim columnaEnTablaIds As String = nombreAux
                            ' An auxiliary key is replaced by its mapped alias in the IDs table
                            ' when the alias is a valid identifier. For example, key "id_linea"
                            ' mapped to "linea_id" adds "linea_id", while a blank or invalid alias
                            ' keeps "id_linea".
                            If dest.MapeoAuxDestinoATablaIds IsNot Nothing AndAlso dest.MapeoAuxDestinoATablaIds.ContainsKey(nombreAux) Then
                                Dim aliasMapeado As String = If(dest.MapeoAuxDestinoATablaIds(nombreAux), "").Trim()
                                If aliasMapeado.Length > 0 AndAlso EsIdentificadorSqlSeguro(aliasMapeado) Then
                                    columnaEnTablaIds = aliasMapeado
                                End If
                            End If
                            columnasIdsSet.Add(columnaEnTablaIds)
                        Next
                    End If
                Next
            Next
        End If
        ' These three columns are added unconditionally, so the set is never empty and the Count
        ' check below always passes.
        columnasIdsSet.Add("id_isometrico")
        columnasIdsSet.Add("id_tramo")
        columnasIdsSet.Add(ColCompaneroIdUnion)
        If columnasIdsSet.Count > 0 Then
            ' Sorting gives the generated SELECT a stable column order from run to run.
            columnasIdsEnCsvControl = columnasIdsSet.OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase).ToList()
        End If
        If usarIdsRapido Then
            ' In fast mode both control table names must resolve. Otherwise the method returns an
            ' empty list, keeping any message the helper set and only writing the default one when
            ' UltimoError is still blank.
            If Not ObtenerNombresTablasControlImportacion(tablaCsvControl, tablaIdsControl, Nothing) OrElse String.IsNullOrWhiteSpace(tablaCsvControl) OrElse String.IsNullOrWhiteSpace(tablaIdsControl) Then
                If String.IsNullOrWhiteSpace(UltimoError) Then
                    UltimoError = "No se pudo resolver tabla_csv de control para construir planes de importación."
                End If
                Return salida
            End If
        End If
        ' Only columns that exist in the IDs control table of the current schema are kept, so the
        ' projection below never names a missing column. In the other mode this list never reaches
        ' SQL.
        If usarIdsRapido AndAlso columnasIdsEnCsvControl IsNot Nothing AndAlso columnasIdsEnCsvControl.Count > 0 Then
            Dim esquemaActual2 As String = EsquemaActual()
            Dim soloExistentesEnIds As New List(Of String)()
            For Each idCol In columnasIdsEnCsvControl
                If String.IsNullOrWhiteSpace(idCol) OrElse Not EsIdentificadorSqlSeguro(idCol) Then Continue For
                If Me.ExisteColumnaEnTabla(esquemaActual2, tablaIdsControl, idCol, Nothing) Then
                    soloExistentesEnIds.Add(idCol)
                End If
            Next
            columnasIdsEnCsvControl = soloExistentesEnIds
        End If
        ' In fast mode, the row key and the join key are both the CSV values id column. Otherwise
        ' the header primary key is looked up in the schema and the join key comes from the values
        ' table.
        Dim colPkCabecera As String = If(usarIdsRapido, ColValoresIdDesgloseCsv, ObtenerColumnaPkDesgloseFichero(EsquemaActual(), Nothing))
        Dim colJoinValoresPorId As String =
            If(usarIdsRapido, ColValoresIdDesgloseCsv, ColumnaClaveDesgloseValoresEnTabla(Nothing))
        Dim dtBase As New DataTable()
        If usarIdsRapido Then
            Dim sqlJoin As New StringBuilder()
            ' The line number is selected again under an alias, so the row loop can read it the
            ' same way whichever query produced the rows.
            sqlJoin.Append("SELECT c.*, c.`").Append(ColDesgloseNumLinea).Append("` AS `").Append(ColAliasNumLineaDesdeDesglose).Append("`")
            ' This set tracks alias suffixes so no two SELECT items share an `ids__X` alias. This
            ' first pass exposes each auxiliary key under its own name even when its IDs column is
            ' mapped. For example, key "id_linea" mapped to "linea_id" yields ids.`linea_id` AS
            ' `ids__id_linea`, but only if "linea_id" survived the existence filter.
            Dim yaAgregadas As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If ctx IsNot Nothing AndAlso ctx.DestinosPorCampo IsNot Nothing Then
                For Each kvp In ctx.DestinosPorCampo
                    If kvp.Value Is Nothing Then Continue For
                    For Each dest In kvp.Value
                        If dest Is Nothing OrElse dest.ClavesDestinoAuxiliares Is Nothing Then Continue For
                        For Each claveAuxListada In dest.ClavesDestinoAuxiliares
                            Dim nombreAuxJoin As String = If(claveAuxListada, "").Trim()
                            If nombreAuxJoin.Length = 0 OrElse Not EsIdentificadorSqlSeguro(nombreAuxJoin) OrElse yaAgregadas.Contains(nombreAuxJoin) Then Continue For
                            Dim columnaEnTablaIds As String = nombreAuxJoin
                            If dest.MapeoAuxDestinoATablaIds IsNot Nothing AndAlso dest.MapeoAuxDestinoATablaIds.ContainsKey(nombreAuxJoin) Then
                                Dim aliasMapeadoJoin As String = If(dest.MapeoAuxDestinoATablaIds(nombreAuxJoin), "").Trim()
                                If aliasMapeadoJoin.Length > 0 AndAlso EsIdentificadorSqlSeguro(aliasMapeadoJoin) Then
                                    columnaEnTablaIds = aliasMapeadoJoin
                                End If
                            End If
                            If columnasIdsEnCsvControl.Any(Function(ic) String.Equals(ic, columnaEnTablaIds, StringComparison.OrdinalIgnoreCase)) Then
                                sqlJoin.Append(", ids.`").Append(columnaEnTablaIds).Append("` AS `ids__").Append(nombreAuxJoin).Append("`")
                                yaAgregadas.Add(nombreAuxJoin)
                            End If
                        Next
                    Next
                Next
            End If
            ' The second pass adds the remaining ID columns under their own names. A mapped column
            ' already exposed under an auxiliary alias is skipped only when both names coincide,
            ' so it can appear twice under different aliases.
            For Each idColMeta In columnasIdsEnCsvControl
                If yaAgregadas.Contains(idColMeta) Then Continue For
                sqlJoin.Append(", ids.`").Append(idColMeta).Append("` AS `ids__").Append(idColMeta).Append("`")
                yaAgregadas.Add(idColMeta)
            Next
            sqlJoin.Append(" FROM `").Append(tablaCsvControl).Append("` c ")
            ' The LEFT JOIN keeps CSV rows that have no IDs row. Their `ids__` columns come back
            ' as DBNull, and the row loop treats that as unresolved.
            sqlJoin.Append("LEFT JOIN `").Append(tablaIdsControl).Append("` ids ON ids.`").Append(ColValoresIdDesgloseCsv).Append("` = c.`").Append(ColValoresIdDesgloseCsv).Append("` ")
            ' Tomar id_asunto desde la cabecera por fichero, para evitar mezcla entre lotes.
            sqlJoin.Append("INNER JOIN `").Append(TablaFichero).Append("` f ON f.`").Append(ColFicheroId).Append("` = c.`").Append(ColDesgloseIdFichero).Append("` AND f.`").Append(ColIdAsunto).Append("` = @asunto ")
            ' Ordering by line number and then by id makes plans come out in file order, with a
            ' deterministic order among rows of the same line.
            sqlJoin.Append("WHERE f.`").Append(ColFicheroId).Append("` = @id ORDER BY c.`").Append(ColDesgloseNumLinea).Append("` ASC, c.`").Append(ColValoresIdDesgloseCsv).Append("` ASC")
            Dim sqlJ As String = sqlJoin.ToString()
            ' Table and column names are concatenated into the text, while the file id and the
            ' subject are passed as parameters.
            Using cmdJoin As New MySqlConnector.MySqlCommand(sqlJ, _cnx.conexion)
                cmdJoin.Parameters.AddWithValue("@id", idFichero)
                cmdJoin.Parameters.AddWithValue("@asunto", _asunto)
                Using daJoin As New MySqlConnector.MySqlDataAdapter(cmdJoin)
                    daJoin.Fill(dtBase)
                End Using
            End Using
        Else
            ' The inner joins return only header rows that have at least one values row, and only
            ' for a file that belongs to the current subject.
            Dim sqlJoin As String =
                "SELECT v.*, d.`" & ColDesgloseNumLinea & "` AS `" & ColAliasNumLineaDesdeDesglose & "` " &
                "FROM `" & TablaDesgloseValores & "` v " &
                "INNER JOIN `" & TablaDesglose & "` d ON d.`" & colPkCabecera & "` = v.`" & colJoinValoresPorId & "` " &
                "INNER JOIN `" & TablaFichero & "` f ON f.`id_fichero_csv` = d.`id_fichero` AND f.`id_asunto` = @asunto " &
                "WHERE f.`id_fichero_csv` = @id " &
                "ORDER BY d.`" & ColDesgloseNumLinea & "` ASC, v.`" & colJoinValoresPorId & "` ASC"
            Using cmd As New MySqlConnector.MySqlCommand(sqlJoin, _cnx.conexion)
                cmd.Parameters.AddWithValue("@id", idFichero)
                cmd.Parameters.AddWithValue("@asunto", _asunto)
                Using da As New MySqlConnector.MySqlDataAdapter(cmd)
                    da.Fill(dtBase)
                End Using
            End Using
        End If
        ' This fallback applies only outside fast mode. When no values rows were found, header
        ' rows are loaded alone so that each line still yields a plan, possibly with no
        ' operations.
        If Not usarIdsRapido AndAlso dtBase.Rows.Count = 0 Then
            Dim sqlDes As String =
                "SELECT d.* FROM `" & TablaDesglose & "` d " &
                "INNER JOIN `" & TablaFichero & "` f ON f.`id_fichero_csv` = d.`id_fichero` AND f.`id_asunto` = @asunto " &
                "WHERE d.`id_fichero` = @id " &
                "ORDER BY d.`" & ColDesgloseNumLinea & "` ASC, d.`" & colPkCabecera & "` ASC"
            Using cmd2 As New MySqlConnector.MySqlCommand(sqlDes, _cnx.conexion)
                cmd2.Parameters.AddWithValue("@id", idFichero)
                cmd2.Parameters.AddWithValue("@asunto", _asunto)
                Using da2 As New MySqlConnector.MySqlDataAdapter(cmd2)
                    dtBase.Clear()
                    da2.Fill(dtBase)
                End Using
            End Using
        End If
        For Each row As DataRow In dtBase.Rows
            ' The helper's id is used first. The primary key column is used only when the helper
            ' returns 0 and that column is present and not null.
            Dim idDesglose As Long = LeerIdDesgloseDesdeFilaTabla(row, dtBase)
            If idDesglose = 0 AndAlso dtBase.Columns.Contains(colPkCabecera) AndAlso row(colPkCabecera) IsNot DBNull.Value Then
                idDesglose = Convert.ToInt64(row(colPkCabecera), CultureInfo.InvariantCulture)
            End If
            Dim numLineaDesgl As Integer = 0
            ' The alias is preferred, and the plain column is used when the alias is absent, as it
            ' is after the fallback query. The line number stays 0 if neither has a value.
            If dtBase.Columns.Contains(ColAliasNumLineaDesdeDesglose) AndAlso row(ColAliasNumLineaDesdeDesglose) IsNot DBNull.Value Then
                numLineaDesgl = Convert.ToInt32(row(ColAliasNumLineaDesdeDesglose), CultureInfo.InvariantCulture)
            ElseIf dtBase.Columns.Contains(ColDesgloseNumLinea) AndAlso row(ColDesgloseNumLinea) IsNot DBNull.Value Then
                numLineaDesgl = Convert.ToInt32(row(ColDesgloseNumLinea), CultureInfo.InvariantCulture)
            End If
            ' One operation is kept per destination table per row, compared case-insensitively, so
            ' several fields mapped to the same table merge into a single DML statement.
            Dim opsPorTabla As New Dictionary(Of String, LorneRelOperacionDmlPropuesta)(StringComparer.OrdinalIgnoreCase)
            For Each col As DataColumn In dtBase.Columns
                Dim nombreCol As String = col.ColumnName
                ' Key, foreign-key, line-number and file-id columns are never treated as data. A
                ' column goes on only if the context maps it to a catalog field that has
                ' destinations.
                If String.Equals(nombreCol, colPkCabecera, StringComparison.OrdinalIgnoreCase) Then Continue For
                If EsNombreColumnaFkDesgloseValores(nombreCol) Then Continue For
                If String.Equals(nombreCol, ColAliasNumLineaDesdeDesglose, StringComparison.OrdinalIgnoreCase) Then Continue For
                If String.Equals(nombreCol, ColDesgloseIdFichero, StringComparison.OrdinalIgnoreCase) Then Continue For
                If String.Equals(nombreCol, ColDesgloseNumLinea, StringComparison.OrdinalIgnoreCase) Then Continue For
                If Not ctx.CampoCatalogoPorColumnaDesglose.ContainsKey(nombreCol) Then Continue For
                Dim campoCat As String = ctx.CampoCatalogoPorColumnaDesglose(nombreCol)
                If Not ctx.DestinosPorCampo.ContainsKey(campoCat) Then Continue For
                Dim valOrigen As Object = row(nombreCol)
                ' DBNull is turned into Nothing so that the conversion and master-alignment
                ' helpers receive one kind of empty value.
                If valOrigen Is DBNull.Value Then
                    valOrigen = Nothing
                End If
                For Each dest In ctx.DestinosPorCampo(campoCat)
                    ' A destination is skipped when it is in FECHA_ETAPA mode, has no source
                    ' table, or has no resolvable destination table.
                    If EsModoDmlFechaEtapaCampo(dest) Then Continue For
                    If String.IsNullOrWhiteSpace(dest.TablaOrigen) Then Continue For
                    Dim tablaDestino As String = ResolverTablaDestinoCompatible(dest.TablaOrigen, Nothing)
                    If String.IsNullOrWhiteSpace(tablaDestino) Then Continue For
                    ' The first destination that reaches a table creates its operation, using that
                    ' destination's CampoId as the key column and this row's id and line number.
                    If Not opsPorTabla.ContainsKey(tablaDestino) Then
                        opsPorTabla(tablaDestino) = New LorneRelOperacionDmlPropuesta With {
                            .TablaDestino = tablaDestino,
                            .ColumnaClaveTabla = If(dest.CampoId, "").Trim(),
                            .Tipo = LorneRelTipoOperacionDml.Ninguna,
                            .IdDesglose = idDesglose,
                            .NumLineaFichero = numLineaDesgl,
                            .Comentario = "Pendiente de clasificar Insert/Update vía ResolverTiposOperacionDml."
                        }
                    End If
                    Dim op = opsPorTabla(tablaDestino)
                    ' "nombre_fichero" as a key means the file-id column. A different key from
                    ' another destination of the same table does not replace the first one; it
                    ' only appends a conflict note to Comentario.
                    If Not String.IsNullOrWhiteSpace(dest.CampoId) Then
                        Dim claveDest As String = dest.CampoId.Trim()
                        If String.Equals(claveDest, "nombre_fichero", StringComparison.OrdinalIgnoreCase) Then
                            claveDest = ColDesgloseIdFichero
                        End If
                        If String.IsNullOrWhiteSpace(op.ColumnaClaveTabla) Then
                            op.ColumnaClaveTabla = claveDest
                        ElseIf Not String.Equals(op.ColumnaClaveTabla, claveDest, StringComparison.OrdinalIgnoreCase) Then
                            op.Comentario = (op.Comentario & " Conflicto campo_id para la misma tabla: " & op.ColumnaClaveTabla & " vs " & claveDest).Trim()
                        End If
                    End If
                    If Not String.IsNullOrWhiteSpace(dest.CampoLectura) Then
                        Dim columnaDestinoSolicitada As String = dest.CampoLectura.Trim()
                        ' The requested column is resolved against the real destination table.
                        ' When nothing resolves, this destination contributes no value.
                        Dim columnaDestino As String = ResolverColumnaDestinoCompatible(tablaDestino, columnaDestinoSolicitada, Nothing)
                        If String.IsNullOrWhiteSpace(columnaDestino) Then
                            If String.IsNullOrWhiteSpace(op.Comentario) Then
                                op.Comentario = "Columna destino no disponible en PRE: " & columnaDestinoSolicitada
                            End If
                            Continue For
                        End If
                        Dim idYaResuelto As Boolean = False
                        Dim valDestino As Object = Nothing
                        Dim claveIdsDestino As String = If(dest.CampoTablaIds, "").Trim()
                        Dim destino_debe_usar_ids As Boolean = False
                        ' In fast mode, with a valid CampoTablaIds, the value comes from an
                        ' `ids__` column when either helper says the destination needs the
                        ' resolved ID. Candidates are tried in order: the key itself, its
                        ' preferred candidates, and for "soldador1" also id_empleado and
                        ' cod_empleado. The first non-null value wins, and Distinct keeps the
                        ' first occurrence of each name.
                        If usarIdsRapido AndAlso claveIdsDestino.Length > 0 AndAlso EsIdentificadorSqlSeguro(claveIdsDestino) Then
                            destino_debe_usar_ids = DebeUsarIdsSegunTipoDestino(tablaDestino, columnaDestino, dest, claveIdsDestino, Nothing)
                            If destino_debe_usar_ids OrElse DebeUsarValorResueltoTablaIdsEnDestino(dest, columnaDestino, claveIdsDestino) Then
                                Dim candidatosIds As New List(Of String)()
                                candidatosIds.Add(claveIdsDestino)
                                candidatosIds.AddRange(ObtenerCandidatosColumnaIdsPreferente(claveIdsDestino))
                                If String.Equals(columnaDestino, "soldador1", StringComparison.OrdinalIgnoreCase) Then
                                    candidatosIds.Add("id_empleado")
                                    candidatosIds.Add("cod_empleado")
                                End If
                                For Each columnaIds In candidatosIds.Distinct(StringComparer.OrdinalIgnoreCase)
                                    Dim columnaId As String = "ids__" & columnaIds
                                    If dtBase.Columns.Contains(columnaId) Then
                                        Dim valIds As Object = row(columnaId)
                                        If valIds IsNot Nothing AndAlso valIds IsNot DBNull.Value Then
                                            valDestino = valIds
                                            idYaResuelto = True
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        ' A destination for the file name or file id always receives the numeric
                        ' file id, overriding any ID resolved above.
                        If String.Equals(columnaDestinoSolicitada, "nombre_fichero", StringComparison.OrdinalIgnoreCase) OrElse
                           String.Equals(columnaDestinoSolicitada, ColDesgloseIdFichero, StringComparison.OrdinalIgnoreCase) Then
                            columnaDestino = ColDesgloseIdFichero
                            valDestino = idFichero
                        ElseIf Not idYaResuelto Then
                            ' If the ID was required but not found, the column is left out so it
                            ' stays NULL. Otherwise the source value is converted using the
                            ' destination's type and format.
                            If destino_debe_usar_ids Then
                                ' Destino normalizado contra *_IDS y sin id: dejar NULL en la extracción.
                                Continue For
                            End If
                            valDestino = LorneRelConversionValores.ConvertirValorSegunTipo(valOrigen, dest.TipoDato, dest.Formato)
                        End If
                        ' Date normalisation runs on both paths, on resolved IDs as well as on
                        ' converted values.
                        If dest.TipoDato = LorneRelTipoDatoCampo.Fecha Then
                            valDestino = NormalizarValorFechaImportacion(valDestino)
                        End If
                        ' A resolved ID that ends up empty after date normalisation is dropped
                        ' here; every other value continues.
                        If Not idYaResuelto OrElse Not (valDestino Is Nothing OrElse valDestino Is DBNull.Value) Then
                            valDestino = If(valDestino Is DBNull.Value, Nothing, valDestino)
                            ' Only resolved IDs are checked against the master table, and the
                            ' aligned id replaces the value only when alignment succeeds.
                            If idYaResuelto AndAlso DebeRevalidarIdContraMaestra(tablaDestino, columnaDestino, dest) Then
                                Dim idAlineado As Object = Nothing
                                If IntentarAlinearIdConMaestra(dest, valOrigen, valDestino, Nothing, idAlineado) Then
                                    valDestino = idAlineado
                                End If
                            End If
                            ' Mandatory ID columns reject non-numeric values, and empty values are
                            ' skipped, so no destination column is ever set to an empty value.
                            If EsColumnaDestinoIdObligatoria(tablaDestino, columnaDestino) AndAlso Not EsValorNumericoCompatibleId(valDestino) Then
                                Continue For
                            End If
                            If EsValorVacioImportacionDml(valDestino) Then
                                Continue For
                            End If
                            op.ColumnasValores(columnaDestino) = valDestino
                            ' The CampoId key column is also filled when it differs from the
                            ' destination column and is not one of the auxiliary keys. Its `ids__`
                            ' value is preferred, then the preferred candidates. Failing that, the
                            ' destination value is copied only if it is a resolved ID or the
                            ' destination column's name is recognised as an ID.
                            If Not String.IsNullOrWhiteSpace(dest.CampoId) Then
                                Dim campoIdActual As String = dest.CampoId.Trim()
                                If String.Equals(campoIdActual, "nombre_fichero", StringComparison.OrdinalIgnoreCase) Then
                                    campoIdActual = ColDesgloseIdFichero
                                End If
                                Dim campoIdEsParteDeIds As Boolean = (dest.ClavesDestinoAuxiliares IsNot Nothing AndAlso
                                                                     dest.ClavesDestinoAuxiliares.Any(
                                                                         Function(c) String.Equals(c, campoIdActual, StringComparison.OrdinalIgnoreCase)))
                                If EsIdentificadorSqlSeguro(campoIdActual) AndAlso
                                   Not String.Equals(campoIdActual, columnaDestino, StringComparison.OrdinalIgnoreCase) AndAlso
                                   Not campoIdEsParteDeIds Then
                                    Dim valorClaveTmp As Object = Nothing
                                    Dim tieneSufijoIds As Boolean = False
                                    If usarIdsRapido Then
                                        Dim columnaIdsTmp As String = "ids__" & campoIdActual
                                        If dtBase.Columns.Contains(columnaIdsTmp) Then
                                            valorClaveTmp = row(columnaIdsTmp)
                                            tieneSufijoIds = Not (valorClaveTmp Is Nothing OrElse valorClaveTmp Is DBNull.Value)
                                        End If
                                        If Not tieneSufijoIds Then
                                            For Each cSufTmp In ObtenerCandidatosColumnaIdsPreferente(campoIdActual)
                                                Dim colSufTmp As String = "ids__" & cSufTmp
                                                If dtBase.Columns.Contains(colSufTmp) Then
                                                    Dim valSufTmp As Object = row(colSufTmp)
                                                    If valSufTmp IsNot Nothing AndAlso valSufTmp IsNot DBNull.Value Then
                                                        valorClaveTmp = valSufTmp
                                                        tieneSufijoIds = True
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                    If tieneSufijoIds Then
                                        op.ColumnasValores(campoIdActual) = valorClaveTmp
                                    ElseIf idYaResuelto OrElse EsNombreColumnaId(columnaDestino) Then
                                        op.ColumnasValores(campoIdActual) = valDestino
                                    End If
                                End If
                            End If
                            ' Each non-null auxiliary `ids__` value is written both as a column
                            ' value and as a WHERE key. When the first listed key has a value, it
                            ' becomes the operation's key column, replacing the CampoId-based one.
                            If usarIdsRapido AndAlso dest.ClavesDestinoAuxiliares IsNot Nothing AndAlso dest.ClavesDestinoAuxiliares.Count > 0 Then
                                For i As Integer = 0 To dest.ClavesDestinoAuxiliares.Count - 1
                                    Dim claveAuxDestino As String = If(dest.ClavesDestinoAuxiliares(i), "").Trim()
                                    If claveAuxDestino.Length = 0 OrElse Not EsIdentificadorSqlSeguro(claveAuxDestino) Then Continue For
                                    Dim columnaIdsAux As String = "ids__" & claveAuxDestino
                                    If Not dtBase.Columns.Contains(columnaIdsAux) Then Continue For
                                    Dim idAux As Object = row(columnaIdsAux)
                                    If idAux Is Nothing OrElse idAux Is DBNull.Value Then Continue For
                                    op.ColumnasValores(claveAuxDestino) = idAux
                                    op.ClavesWhere(claveAuxDestino) = idAux
                                    If i = 0 Then
                                        op.ColumnaClaveTabla = claveAuxDestino
                                    End If
                                Next
                            End If
                            ' FiltroRefCampo is sanitised to find the source column, and
                            ' FiltroCampo1 names the matching destination column. The first
                            ' non-null criterion for a table is kept, and a different later one
                            ' only appends a warning.
                            Dim colOrIdAux1Dest As String = If(dest.FiltroCampo1, "").Trim()
                            Dim colRefAux1 As String = If(dest.FiltroRefCampo, "").Trim()
                            If colOrIdAux1Dest.Length > 0 AndAlso
                               colRefAux1.Length > 0 AndAlso
                               EsIdentificadorSqlSeguro(colOrIdAux1Dest) Then
                                Dim nomColOrAux1 As String = SanearNombreColumnaMysql(colRefAux1)
                                If dtBase.Columns.Contains(nomColOrAux1) Then
                                    Dim valOrAux1 As Object = row(nomColOrAux1)
                                    If valOrAux1 IsNot Nothing AndAlso valOrAux1 IsNot DBNull.Value Then
                                        If String.IsNullOrEmpty(op.ColumnaFiltroReferenciaEnDestino) Then
                                            op.ColumnaFiltroReferenciaEnDestino = colOrIdAux1Dest
                                            op.ValorFiltroReferencia = valOrAux1
                                        ElseIf Not (String.Equals(op.ColumnaFiltroReferenciaEnDestino, colOrIdAux1Dest, StringComparison.OrdinalIgnoreCase) AndAlso
                                                    ValoresImportacionEquivalentes(valOrAux1, op.ValorFiltroReferencia)) Then
                                            op.Comentario = (op.Comentario & " Aviso: varios criterios col_or_id_aux1 en la misma tabla; se conserva el primero.").Trim()
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next
            ' One plan is added per row even when it has no operations. Within the plan, each
            ' operation passes through the three helpers in order, so the purge of columns without
            ' a physical column sees anything the first two added.
            Dim planFila As New LorneRelPlanFilaImportacion With {
                .IdDesglose = idDesglose,
                .NumLineaFichero = numLineaDesgl
            }
            For Each kvp In opsPorTabla
                AsegurarIdsTablaIdsEnOperacionDml(kvp.Value, dtBase, row, usarIdsRapido)
                AplicarClavePreferenteOperacionPorTabla(kvp.Value, dtBase, row)
                PurgarColumnasValoresSinColumnaFisicaEnOperacionDml(kvp.Value, Nothing)
                planFila.Operaciones.Add(kvp.Value)
            Next
            salida.Add(planFila)
        Next
        Return salida
    End Function

    ''' <summary>
    ''' Indica si el campo usa el modo <c>FECHA_ETAPA</c>;
    ''' no alimenta operaciones DML en <see cref="ConstruirPlanesImportacionPorFichero"/>.
    ''' </summary>
    Private Shared Function EsModoDmlFechaEtapaCampo(dest As LorneRelMapeoCampoDestino) As Boolean
        ' A null destination is not FECHA_ETAPA. The mode is trimmed and compared with
        ' ModoDmlFechaEtapa without regard to case.
        If dest Is Nothing Then Return False
        Return String.Equals(If(dest.ModoDml, "").Trim(), ModoDmlFechaEtapa, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Matching is case-insensitive after trimming. Any table name ending in _tramos_lornerel
    ''' or _tramos_lornerel_datos matches, whatever its prefix.
    ''' </summary>
    Private Shared Function EsTablaTramosLornerelDatos(tabla As String) As Boolean
        ' A null table name counts as empty and returns False. The two exact names are also
        ' matched by the suffix checks.
        Dim t As String = If(tabla, "").Trim().ToLowerInvariant()
        Return t = "dodom_tramos_lornerel_datos" OrElse
               t = "dodom_tramos_lornerel" OrElse
               t.EndsWith("_tramos_lornerel_datos", StringComparison.OrdinalIgnoreCase) OrElse
               t.EndsWith("_tramos_lornerel", StringComparison.OrdinalIgnoreCase)
    End Function

End Class
