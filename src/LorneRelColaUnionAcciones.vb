Imports System.Globalization
Imports MySqlConnector

Public Module LorneRelColaUnionAcciones

    ''' <summary>
    ''' Applies to every command in this module: 600 s is 10 minutes.
    ''' </summary>
    Private Const TimeoutSeg As Integer = 600

    ' =====================================================================
    ' Conexión operativa
    '
    ' Para las acciones sobre la cola de LorneRel se abre una conexión
    ' propia y se suelta al terminar con CerrarConexionOperativa.
    '
    ' Mientras dura el trabajo operativo se suspende el autocierre de la
    ' conexión, para evitar cortes en consultas largas.
    ' CerrarConexionOperativa lo reanuda antes de cerrar la conexión.
    ' =====================================================================

    Friend Function AbrirConexionOperativa() As Conexion
        ' Autoclose is suspended before opening, so it is already off for the first query.
        Dim cnx As New Conexion(Nothing)

        ' Durante operaciones pesadas no se debe auto-cerrar la conexión
        ' entre consultas.
        cnx.SuspenderAutoCierreConexion()

        If Not cnx.IsOpen Then
            cnx.AbrirConexion(False)
        End If
        If cnx.conexion Is Nothing OrElse Not cnx.IsOpen Then
            ' Uses the recorded open failure as the message when there is one.
            Throw New InvalidOperationException("Sin conexión a BD. " & If(String.IsNullOrWhiteSpace(cnx.UltimoFalloAbrirConexion), "Compruebe el entorno.", cnx.UltimoFalloAbrirConexion))
        End If
        Return cnx
    End Function

    Friend Sub CerrarConexionOperativa(ByVal cnx As Conexion)
        ' Nothing is accepted so that a Finally can call this when opening threw and cnx was never
        ' assigned.
        If cnx Is Nothing Then Exit Sub
        ' Reactivar el autocierre antes de cerrar la conexión.
        cnx.ReanudarAutoCierreConexion()
        cnx.CerrarConexion()
    End Sub

    ' =====================================================================
    ' Marcar para crear
    '
    ' Inserta en DodoM_lornerel_cola_union, una a una, las uniones candidatas
    ' a crear en LorneRel según el último WDUMP importado del asunto. Una
    ' unión que ya tiene una fila no eliminada en la cola no se vuelve a
    ' insertar (INSERT ... WHERE NOT EXISTS).
    ' =====================================================================

    Public Function Encolar(ByVal cnx As Conexion, ByVal idAsunto As Integer,
                            ByVal authId As Integer,
                            ByVal soloConProduccion As Boolean,
                            Optional ByVal soloIdsUnion As IList(Of Integer) = Nothing) As ResultadoEncolado
        Dim res As New ResultadoEncolado
        ' La foto de LorneRel: el último WDUMP importado del asunto. Sin él no
        ' sabemos con certeza qué uniones existen ya, así que no se encola
        ' nada.
        Dim idFicheroWdump As Long = LorneRelColaUnionConsultas.UltimoIdFicheroWdump(cnx, idAsunto)
        ' A value of 0 or less means no WDUMP. SinWdump makes Texto explain why nothing was queued
        ' instead of showing counts.
        If idFicheroWdump <= 0 Then
            res.SinWdump = True
            Return res
        End If
        Dim candidatas As DataTable = LorneRelColaUnionConsultas.CargarCandidatas(
            cnx, idAsunto, idFicheroWdump, soloConProduccion, soloIdsUnion)
        ' With no candidates, every counter stays at 0.
        If candidatas.Rows.Count = 0 Then Return res

        For Each fila As DataRow In candidatas.Rows
            Dim idUnion As Integer = Convert.ToInt32(fila.Item("id_union"), CultureInfo.InvariantCulture)
            ' Only the value 1 means repair; any other number is treated as a normal joint.
            Dim esRep As Boolean = (Convert.ToInt32(fila.Item("es_reparacion"), CultureInfo.InvariantCulture) = 1)
            Dim isoEnWdump As Boolean = (Convert.ToInt32(fila.Item("iso_en_lornerel"), CultureInfo.InvariantCulture) = 1)

            Dim idUnionOrig As Integer = 0
            If esRep Then
                ' Returns 0 when nothing matches, and @orig below then becomes NULL.
                idUnionOrig = ResolverUnionOriginal(cnx, ValorEntero(fila, "id_isometrico"),
                                                    ValorTexto(fila, "cod_union_base"))
            End If

            Dim avisos As New List(Of String)
            ' A missing isometric only adds a warning; the joint is still queued.
            If Not isoEnWdump Then
                avisos.Add("AVISO: el isométrico no aparece en el último WDUMP; revisar que LorneRel lo tenga")
            End If
            If String.IsNullOrWhiteSpace(ValorTexto(fila, "weld_cat")) Then
                avisos.Add("AVISO: falta W.Cat (S taller / F campo)")
            End If
            If String.IsNullOrWhiteSpace(ValorTexto(fila, "weld_size")) Then
                avisos.Add("AVISO: falta diámetro")
            End If
            If String.IsNullOrWhiteSpace(ValorTexto(fila, "espesor")) Then
                avisos.Add("AVISO: falta espesor")
            End If
            If esRep Then
                avisos.Add("Reparación: asignar Rework Code antes de autorizar")
            End If

            ' NOT EXISTS: el SELECT solo tiene una fila si no hay ya una
            ' fila no eliminada en la cola para esa unión.
            Const sql As String = "INSERT INTO `DodoM_lornerel_cola_union` (" &
                                  " id_asunto, id_union, id_isometrico, id_tramo," &
                                  " cod_isometrico, cod_tramo, cod_union, weld_size, espesor," &
                                  " weld_cat, weld_type, rework_code, id_union_original," &
                                  " id_fichero_verificado, f_verificacion, estado, resultado," &
                                  " e_crear, f_crear)" &
                                  " SELECT @a, @u, @iso, @tramo, @c_iso, @c_tramo, @c_union," &
                                  "        @size, @esp, @cat, @tipo, NULL, @orig, @f, NOW(), 'PENDIENTE', @aviso," &
                                  " @e, NOW(3)" &
                                  " FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM `DodoM_lornerel_cola_union` col" &
                                  "                              WHERE col.id_union = @u AND col.f_eliminar IS NULL)"
            ' Only f_eliminar is checked, so a DESCARTADO row still blocks the insert: a discarded
            ' joint is never queued again unless its row is marked deleted. New rows always start
            ' PENDIENTE with rework_code NULL.
            Using cmd As New MySqlCommand(sql, cnx.conexion)
                cmd.CommandTimeout = TimeoutSeg
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@u", idUnion)
                AgregarEnteroONulo(cmd, "@iso", ValorEntero(fila, "id_isometrico"))
                AgregarEnteroONulo(cmd, "@tramo", ValorEntero(fila, "id_tramo"))
                cmd.Parameters.AddWithValue("@c_iso", ValorTexto(fila, "cod_isometrico"))
                AgregarTextoONulo(cmd, "@c_tramo", ValorTexto(fila, "cod_tramo"))
                cmd.Parameters.AddWithValue("@c_union", ValorTexto(fila, "cod_union"))
                AgregarTextoONulo(cmd, "@size", ValorTexto(fila, "weld_size"))
                AgregarTextoONulo(cmd, "@esp", ValorTexto(fila, "espesor"))
                AgregarTextoONulo(cmd, "@cat", ValorTexto(fila, "weld_cat"))
                AgregarTextoONulo(cmd, "@tipo", ValorTexto(fila, "weld_type"))
                AgregarEnteroONulo(cmd, "@orig", idUnionOrig)
                cmd.Parameters.AddWithValue("@f", idFicheroWdump)
                ' An empty warning list joins to "", which AgregarTextoONulo turns into NULL. Two
                ' warnings give "AVISO: falta diámetro | AVISO: falta espesor".
                AgregarTextoONulo(cmd, "@aviso", String.Join(" | ", avisos))
                ' A non-positive authId is stored as 1000, not NULL, so e_crear is always filled.
                cmd.Parameters.AddWithValue("@e", If(authId > 0, authId, 1000))
                ' The NOT EXISTS filter yields zero rows when the joint is already queued, so 0
                ' affected rows counts as YaEncoladas rather than as a failure.
                If cmd.ExecuteNonQuery() > 0 Then
                    res.Encoladas += 1
                Else
                    res.YaEncoladas += 1
                End If
            End Using
        Next
        Return res
    End Function

    ''' <summary>
    ''' La unión original de una reparación, por código dentro del
    ''' isométrico: código literal primero y, si no, por valor numérico
    ''' (la 0002 equivale a la "2").
    ''' </summary>
    Private Function ResolverUnionOriginal(ByVal cnx As Conexion, ByVal idIsometrico As Integer, ByVal codBase As String) As Integer
        ' Without an isometric or a base code there is nothing to search, and 0 is stored as NULL
        ' by the caller.
        If idIsometrico <= 0 OrElse String.IsNullOrWhiteSpace(codBase) Then Return 0
        ' Numeric matching applies only when both codes are all digits, so "2A" matches only
        ' literally. For "2", both "0002" and "2" match. The ORDER BY puts the literal match
        ' first, then the lowest id_union.
        Const sql As String =
            "SELECT uo.id_union FROM gstpr_wm_uniones uo" &
            " WHERE uo.id_isometrico = @i AND uo.f_eliminar IS NULL" &
            "   AND (TRIM(CONVERT(uo.cod_union USING latin1)) = @c" &
            "        OR (TRIM(CONVERT(uo.cod_union USING latin1)) REGEXP '^[0-9]+$'" &
            " AND @c REGEXP '^[0-9]+$'" &
            "            AND CAST(TRIM(CONVERT(uo.cod_union USING latin1)) AS UNSIGNED) = CAST(@c AS UNSIGNED)))" &
            " ORDER BY (TRIM(CONVERT(uo.cod_union USING latin1)) = @c) DESC, uo.id_union LIMIT 1"
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@i", idIsometrico)
            cmd.Parameters.AddWithValue("@c", codBase.Trim())
            Dim v As Object = cmd.ExecuteScalar()
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return 0
            Return Convert.ToInt32(v, CultureInfo.InvariantCulture)
        End Using
    End Function

    ' =====================================================================
    ' Cambio de estado / descarte masivo
    '
    ' Las filas de la cola no se borran: se pasan a estado DESCARTADO. Las
    ' filas CREADO quedan fuera del descarte.
    ' =====================================================================

    ''' <summary>Pasa el estado de las filas seleccionadas (que estaban en
    ''' <paramref name="estadoOrigen"/>) a <paramref name="estadoDestino"/>.
    ''' Al autorizar se sella quién autorizó; al volver a PENDIENTE se
    ''' limpia.</summary>
    Public Function CambiarEstado(ByVal cnx As Conexion, ByVal idAsunto As Integer,
                                  ByVal ids As IList(Of Long),
                                  ByVal estadoOrigen As String,
                                  ByVal estadoDestino As String,
                                  ByVal authId As Integer) As Integer
        If ids Is Nothing OrElse ids.Count = 0 Then Return 0
        ' Each id is a Long written with the invariant culture, so the IN list holds only integer
        ' literals, for example 5,12,40.
        Dim idsSql As String = String.Join(",", ids.Select(Function(i) i.ToString(CultureInfo.InvariantCulture)))

        Dim cols As String = ""
        ' Destination states other than AUTORIZADO and PENDIENTE leave e_autorizar unchanged. The
        ' match ignores case, but estado is written exactly as given.
        If String.Equals(estadoDestino, "AUTORIZADO", StringComparison.OrdinalIgnoreCase) Then
            cols = ", e_autorizar = @e_aut"
        ElseIf String.Equals(estadoDestino, "PENDIENTE", StringComparison.OrdinalIgnoreCase) Then
            cols = ", e_autorizar = NULL"
        End If

        ' The estado = @origen condition skips rows no longer in the source state. The return
        ' value can therefore be lower than ids.Count.
        Dim sql As String = "UPDATE `DodoM_lornerel_cola_union` SET estado = @destino" & cols &
                            " WHERE id_asunto = @a AND f_eliminar IS NULL AND estado = @origen" &
                            "   AND id_cola IN (" & idsSql & ")"
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            cmd.Parameters.AddWithValue("@origen", estadoOrigen)
            cmd.Parameters.AddWithValue("@destino", estadoDestino)
            ' An authId of 0 or less is written as NULL.
            If cols.Contains("@e_aut") Then AgregarEnteroONulo(cmd, "@e_aut", authId)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>Descarta a mano las filas seleccionadas (que no estén
    ''' CREADO). El motivo queda en el resultado; si no se indica, se
    ''' usa "Descartada a mano".</summary>
    Public Function Descartar(ByVal cnx As Conexion, ByVal idAsunto As Integer,
                              ByVal ids As IList(Of Long),
                              ByVal motivo As String, Optional ByVal soloUnionesAnuladas As Boolean = False) As Integer
        If ids Is Nothing OrElse ids.Count = 0 Then Return 0
        Dim idsSql As String = String.Join(",", ids.Select(Function(i) i.ToString(CultureInfo.InvariantCulture)))
        ' Overwrites resultado, so the warnings stored by Encolar are replaced by the reason.
        ' CREADO rows are never touched. soloUnionesAnuladas keeps only rows whose union is
        ' annulled or removed.
        Dim sql As String = "UPDATE `DodoM_lornerel_cola_union` SET estado = 'DESCARTADO', resultado = @m" &
                            " WHERE id_asunto = @a AND f_eliminar IS NULL" &
                            "   AND estado <> 'CREADO'" &
                            "   AND id_cola IN (" & idsSql & ")" &
                            If(soloUnionesAnuladas, " AND id_union NOT IN (SELECT u.id_union FROM gstpr_wm_uniones u WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL)", "")
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            cmd.Parameters.AddWithValue("@m", If(String.IsNullOrWhiteSpace(motivo), "Descartada a mano", motivo.Trim()))
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>Asigna (o limpia, si reworkCode está vacío) el Rework Code de
    ''' las uniones seleccionadas. Solo sobre filas PENDIENTE, AUTORIZADO o
    ''' ERROR.</summary>
    Public Function AsignarReworkCode(ByVal cnx As Conexion, ByVal idAsunto As Integer,
                                      ByVal ids As IList(Of Long),
                                      ByVal reworkCode As String) As Integer
        If ids Is Nothing OrElse ids.Count = 0 Then Return 0
        Dim idsSql As String = String.Join(",", ids.Select(Function(i) i.ToString(CultureInfo.InvariantCulture)))
        ' An empty or blank code is stored as NULL, and any other code is trimmed. DESCARTADO and
        ' CREADO rows are left out.
        Dim sql As String = "UPDATE `DodoM_lornerel_cola_union` SET rework_code = @r" &
                            " WHERE id_asunto = @a AND f_eliminar IS NULL" &
                            "   AND estado IN ('PENDIENTE','AUTORIZADO','ERROR')" &
                            "   AND id_cola IN (" & idsSql & ")"
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            AgregarTextoONulo(cmd, "@r", reworkCode)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ' =====================================================================
    ' Atajo tras crear uniones
    '
    ' Cuando se acaban de crear en JalnoVio uniones que el último WDUMP de
    ' LorneRel no contiene, se ofrece encolarlas de golpe: quedan en
    ' PENDIENTE hasta que el usuario las autorice.
    ' =====================================================================

    ''' <summary>Ofrece (con confirmación) encolar para crear en LorneRel las
    ''' uniones recién creadas en JalnoVio (<paramref name="idsUnion"/>) de un
    ''' asunto, si todavía no están en LorneRel según el último WDUMP
    ''' importado. Abre y cierra su propia conexión operativa; el resultado
    ''' se muestra en un MessageBox. Cualquier fallo se avisa con un
    ''' MessageBox pero no se propaga.</summary>
    Public Sub OfrecerEncolarUnionesNuevas(ByVal owner As Windows.Forms.IWin32Window,
                                           ByVal idAsunto As Integer,
                                           ByVal authId As String,
                                           ByVal idsUnion As IEnumerable(Of Integer))
        Try
            If idAsunto <= 0 OrElse idsUnion Is Nothing Then Return
            ' Drops ids of 0 or less and duplicates. An empty result offers nothing.
            Dim lista As List(Of Integer) = idsUnion.Where(Function(i) i > 0).Distinct().ToList()
            If lista.Count = 0 Then Return

            Dim authNum As Integer
            ' An empty or non-numeric authId leaves authNum at 0, which Encolar stores as 1000.
            Integer.TryParse(If(authId, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, authNum)

            Dim cnx As Conexion = Nothing
            Try
                cnx = AbrirConexionOperativa()

                ' ¿Hay foto de LorneRel (WDUMP) con la que comparar? Sin ella
                ' no sabemos si la unión ya existe: no se ofrece nada.
                Dim idFicheroWdump As Long = LorneRelColaUnionConsultas.UltimoIdFicheroWdump(cnx, idAsunto)
                ' Returning here still runs the Finally, so the connection is always closed.
                If idFicheroWdump <= 0 Then Return

                Dim candidatas As DataTable = LorneRelColaUnionConsultas.CargarCandidatas(
                    cnx, idAsunto, idFicheroWdump, False, lista)
                If candidatas.Rows.Count = 0 Then Return

                ' Resumen para la pregunta (máximo 10 líneas).
                Dim lineas As New List(Of String)
                ' There is at least one row here, so this takes rows 0 to 9 at most. With 14
                ' candidates it shows 10 lines plus "… y 4 más".
                For i As Integer = 0 To System.Math.Min(9, candidatas.Rows.Count - 1)
                    lineas.Add("  · " & ValorTexto(candidatas.Rows(i), "cod_isometrico") & " / " & ValorTexto(candidatas.Rows(i), "cod_union"))
                Next
                Dim resumen As String = String.Join(vbCrLf, lineas)
                If candidatas.Rows.Count > 10 Then resumen &= vbCrLf & "  … y " & (candidatas.Rows.Count - 10).ToString(CultureInfo.InvariantCulture) & " más"

                If Windows.Forms.MessageBox.Show(owner,
                        candidatas.Rows.Count.ToString(CultureInfo.InvariantCulture) & " unión(es) recién creadas no están en LorneRel:" & vbCrLf & vbCrLf &
                        resumen & vbCrLf & vbCrLf &
                        "¿Encolarlas para que el robot las cree en LorneRel?" & vbCrLf &
                        "Quedan en PENDIENTE: nadie escribe en la web del cliente hasta que se autoricen.",
                        "Crear uniones en LorneRel",
                        Windows.Forms.MessageBoxButtons.YesNo,
                        Windows.Forms.MessageBoxIcon.Question) <> Windows.Forms.DialogResult.Yes Then Return

                ' Passes soloConProduccion False and the same id list, matching the candidate
                ' query used for the question.
                Dim res As ResultadoEncolado = Encolar(cnx, idAsunto, authNum, False, lista)
                Windows.Forms.MessageBox.Show(owner, res.Texto(), "Crear uniones en LorneRel",
                                              Windows.Forms.MessageBoxButtons.OK,
                                              Windows.Forms.MessageBoxIcon.Information)
            Finally
                CerrarConexionOperativa(cnx)
            End Try
        Catch ex As Exception
            ' A failure while showing the warning is swallowed too, so no exception leaves this
            ' Sub.
            Try
                Windows.Forms.MessageBox.Show(owner,
                        "Las uniones se crearon en JalnoVio, pero no se pudo ofrecer encolarlas para LorneRel: " & ex.Message & vbCrLf &
                        "Se pueden encolar luego desde «Crear uniones LorneRel…».",
                        "Crear uniones en LorneRel",
                        Windows.Forms.MessageBoxButtons.OK,
                        Windows.Forms.MessageBoxIcon.Warning)
            Catch
            End Try
        End Try
    End Sub

    ' =====================================================================
    ' Reporte de encolado
    ' =====================================================================

    Public NotInheritable Class ResultadoEncolado
        Public Property Encoladas As Integer
        Public Property YaEnLorneRel As Integer
        Public Property YaEncoladas As Integer
        Public Property SinWdump As Boolean

        ''' <summary>
        ''' SinWdump takes priority over the counters.
        ''' </summary>
        Public Function Texto() As String
            If SinWdump Then
                Return "El asunto no tiene ningún WDUMP importado: sin esa foto de LorneRel " &
                       "no se puede garantizar que la unión no exista ya, así que no se encola nada."
            End If
            Return "Encoladas " & Encoladas.ToString(CultureInfo.InvariantCulture) &
                   " · ya en LorneRel " & YaEnLorneRel.ToString(CultureInfo.InvariantCulture) &
                   " · ya estaban en cola " & YaEncoladas.ToString(CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' Blank text becomes NULL; other text is stored trimmed.
    ''' </summary>
    Private Sub AgregarTextoONulo(ByVal cmd As MySqlCommand, ByVal nombre As String, ByVal valor As String)
        If String.IsNullOrWhiteSpace(valor) Then
            cmd.Parameters.AddWithValue(nombre, DBNull.Value)
        Else
            cmd.Parameters.AddWithValue(nombre, valor.Trim())
        End If
    End Sub

    ''' <summary>
    ''' Zero or negative becomes NULL, so 0 means "no value" for every id in this module.
    ''' </summary>
    Private Sub AgregarEnteroONulo(ByVal cmd As MySqlCommand, ByVal nombre As String, ByVal valor As Integer)
        If valor > 0 Then
            cmd.Parameters.AddWithValue(nombre, valor)
        Else
            cmd.Parameters.AddWithValue(nombre, DBNull.Value)
        End If
    End Sub

    ''' <summary>
    ''' A missing column or a NULL value both give "".
    ''' </summary>
    Private Function ValorTexto(ByVal fila As DataRow, ByVal col As String) As String
        If fila Is Nothing OrElse Not fila.Table.Columns.Contains(col) OrElse fila.IsNull(col) Then Return ""
        Return Convert.ToString(fila.Item(col), CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' A missing column, NULL or non-integer text all give 0; "12.0" also gives 0.
    ''' </summary>
    Private Function ValorEntero(ByVal fila As DataRow, ByVal col As String) As Integer
        If fila Is Nothing OrElse Not fila.Table.Columns.Contains(col) OrElse fila.IsNull(col) Then Return 0
        Dim v As Integer
        Integer.TryParse(Convert.ToString(fila.Item(col), CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, v)
        Return v
    End Function

End Module
