Imports System.Globalization
Imports System.Text
Imports MySqlConnector

''' <summary>
''' Campo NDE de DODO Mobile: el EP diario de LorneRel se importa (cabecera y
''' filas por código NDE) y se "calcula" en el lado Dodo, cruzándolo con las
''' uniones, requeridos, remesas e informes reales y con el WDUMP importado, para
''' surtir a la app móvil.
'''
''' Tablas propias: DodoM_nde_field_fichero, DodoM_nde_field_ep_dia,
''' DodoM_nde_field_dia y DodoM_nde_field_dia_detalle.
'''
''' Un mismo fichero (id_asunto + hash_fichero) no se importa dos veces, y cada
''' día y ámbito tiene un único fichero vigente.
''' </summary>
Public Module NdeFieldConsultas

#Region " Constantes "

    Public Const AmbitoCampo As String = "C"
    Public Const AmbitoTaller As String = "T"
    Public Const AmbitoTodos As String = "*"   ' lista la tabla completa, de las dos zonas

    Private Const TablaWdumpCsv As String = "DodoM_import_pm25_005_wdump_csv"
    Private Const TablaWdumpIds As String = "DodoM_import_pm25_005_wdump_ids"

    ''' <summary>
    ''' Nombre legible del ámbito: "C" Campo, "T" Taller y cualquier otro valor
    ''' las dos zonas.
    ''' </summary>
    Public Function NombreAmbito(ambito As String) As String
        ' Goes through Normalizado, so "c " and "C" give the same name.
        Select Case Normalizado(ambito)
            Case AmbitoCampo : Return "Campo"
            Case AmbitoTaller : Return "Taller"
            Case Else : Return "Campo y taller"
        End Select
    End Function

    ''' <summary>
    ''' Null, blank or any unknown value becomes "*", so the ambito stored and queried is always
    ''' "C", "T" or "*". The input is trimmed and compared case-insensitively.
    ''' </summary>
    Friend Function Normalizado(ambito As String) As String
        Dim v As String = (If(ambito, "")).Trim().ToUpperInvariant()
        If v = AmbitoCampo OrElse v = AmbitoTaller Then Return v
        Return AmbitoTodos
    End Function

    ''' <summary>
    ''' Filtro por la ubicación (zona) del asunto para el ámbito elegido:
    ''' "C" -> zona 1; "T" -> zona 2; "*" ("Todos") -> ninguno.
    ''' </summary>
    Friend Function SqlFiltroAmbito(idAsunto As Integer, ambito As String, aliasUb As String) As String

        Dim ambNorm As String = Normalizado(ambito)

        ' No filter for "*": both zones and unions without a location are included.
        If "*" = ambNorm Then
            Return ""
        End If

        ' Zone 1 serves "C" and zone 2 serves "T", each with a fixed fallback code when unset. The
        ' fragment starts with " AND", so callers append it after an existing WHERE condition. A
        ' NULL location compares as an empty string.
        With ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(idAsunto)
            Dim codZona As String = (
                If(
                    "C" = ambNorm,
                    (If(.CodZona1, "F")),
                    (If(.CodZona2, "S"))))

            codZona = codZona.Trim()

            Return (
            " AND UPPER(TRIM(IFNULL(CONVERT(" & aliasUb & ".cod_ubicacion USING latin1), ''))) = " &
                importacion_datos_cliente.SqlLiteralLatin1(codZona.ToUpperInvariant()))
        End With
    End Function

    ''' <summary>
    ''' Zero or negative ids are stored as a NULL employee.
    ''' </summary>
    Private Function EmpleadoONulo(authId As Integer) As Object
        If authId > 0 Then Return authId

        Return DBNull.Value

    End Function

#End Region

#Region " Tipos de columna del Campo NDE "

    ''' <summary>
    ''' Columnas (códigos NDE) del Campo NDE.
    ''' </summary>
    Public ReadOnly CodsNde As String() =
        {"RT", "UT", "MT", "PT", "PMI", "FN", "PWHT", "HT", "PADLT", "ORIF", "RT SW"}

    ''' <summary>
    ''' Tipos de unión "Socket Weld": su RT se cuenta en la columna "RT SW".
    ''' </summary>
    Private ReadOnly TiposSocketWeld As String() = {"SW", "SWB"}

    ''' <summary>
    ''' Prefijo en el WDUMP por columna del Campo NDE: columnas "PREF_Selected_Date"
    ''' (la unión designada para ese ensayo) y "PREF_Report" (informe consignado).
    ''' </summary>
    Private ReadOnly PrefijoWdump As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"RT", "rt"}, {"RT SW", "rt"}, {"UT", "ut"}, {"MT", "mt"}, {"PT", "pt"},
        {"PMI", "pmi"}, {"FN", "fn"}, {"PWHT", "pwht"}, {"HT", "ht"},
        {"PADLT", "padlt"}, {"ORIF", "orif"}}

    ''' <summary>Columnas ("rt", "ut"...) de la entidad WDUMP del asunto.</summary>
    Private ReadOnly ColumnaWdump As String() =
        {"rt", "ut", "mt", "pt", "pmi", "fn", "pwht", "ht", "padlt", "orif"}

#End Region

#Region " Persistencia de la cabecera del fichero "

    ''' <summary>
    ''' Inserta la cabecera del fichero y sus filas (o reactiva la cabecera si el
    ''' mismo fichero ya existía). Devuelve el id_fichero_nde.
    ''' </summary>
    Public Function GuardarFichero(fich As FicheroNde, contenido As Byte(),
                                   authId As Integer, ByRef yaExistia As Boolean,
                                   ByRef sustituyoOtro As Boolean) As Integer

        yaExistia = False
        sustituyoOtro = False

        ' With no file or asunto <= 0, nothing is written and both flags stay False.
        If fich Is Nothing OrElse fich.IdAsunto <= 0 Then Return 0

        Dim cnx As New Conexion(Nothing) : Dim idFich As Integer

        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)

            '   * (A) Un mismo fichero no se importa dos veces: identificador
            '   *     id_asunto + hash_fichero.
            Dim idExistente As Integer = 0
            ' IFNULL(MAX(...), 0) makes the scalar 0 rather than NULL when there is no match.
            Using q As New MySqlCommand(
                "SELECT IFNULL(MAX(id_fichero_nde), 0) FROM DodoM_nde_field_fichero " &
                "WHERE id_asunto = @a AND hash_fichero = @h",
                cnx.conexion)
                q.CommandTimeout = TimeoutSeg
                q.Parameters.AddWithValue("@a", fich.IdAsunto)
                q.Parameters.AddWithValue("@h", fich.HashFichero)
                idExistente = Convert.ToInt32(q.ExecuteScalar(), CultureInfo.InvariantCulture)
            End Using

            ' Re-importing the same asunto and hash reuses the header. It is undeleted and takes
            ' the new ambito and data date, but its ep_dia rows are the ones stored the first
            ' time; fich.Filas is not written again.
            If idExistente > 0 Then
                '   * Mismo fichero ya importado: se reactiva con el ámbito y la
                '   *  fecha datos actuales.
                yaExistia = True
                Using u As New MySqlCommand(
                    "UPDATE DodoM_nde_field_fichero SET ambito = @amb, fecha_datos = @fd, " &
                    "f_eliminar = NULL, e_eliminar = NULL WHERE id_fichero_nde = @id",
                    cnx.conexion)
                    u.CommandTimeout = TimeoutSeg
                    u.Parameters.AddWithValue("@amb", Normalizado(fich.Ambito))
                    u.Parameters.AddWithValue("@fd", fich.FechaDatos.Date)
                    u.Parameters.AddWithValue("@id", idExistente)
                    u.ExecuteNonQuery()
                End Using

                ' (A) Cabeceras del mismo día con otro hash pero mismo ámbito
                sustituyoOtro = DejarUnicoFicheroDelDia(cnx, fich, idExistente, authId)

                GuardarFichero = idExistente
                Exit Function
            End If

            ' Header and rows are written in one transaction, so a failed row leaves no header behind.
            EjecutarEn(cnx, "START TRANSACTION", Nothing)
            Try
            Using ins As New MySqlCommand(
                "INSERT INTO DodoM_nde_field_fichero (id_asunto, fecha_datos, nombre_fichero, hash_fichero, tamano, " &
                "proyecto, sub_con_code, ambito, contenido, e_crear, f_crear) " &
                "VALUES (@a, @fd, @n, @h, @t, @p, @s, @amb, @blob, @e, NOW()); SELECT LAST_INSERT_ID();",
                cnx.conexion)
                ins.CommandTimeout = TimeoutSeg
                ins.Parameters.AddWithValue("@a", fich.IdAsunto)
                ins.Parameters.AddWithValue("@fd", fich.FechaDatos.Date)
                ins.Parameters.AddWithValue("@n", If(fich.NombreFichero, ""))
                ins.Parameters.AddWithValue("@h", fich.HashFichero)
                ins.Parameters.AddWithValue("@t", fich.Tamano)
                ins.Parameters.AddWithValue("@p", If(fich.Proyecto, ""))
                ins.Parameters.AddWithValue("@s", If(fich.SubConCode, ""))
                ins.Parameters.AddWithValue("@amb", Normalizado(fich.Ambito))
                ' Empty or missing content is stored as NULL, which CargarContenido returns as
                ' Nothing.
                ins.Parameters.AddWithValue("@blob", (If(contenido IsNot Nothing AndAlso contenido.Length > 0,
                                            CObj(contenido), DBNull.Value)))
                ins.Parameters.AddWithValue("@e", EmpleadoONulo(authId))
                ' LAST_INSERT_ID runs in the same command, so the id belongs to this insert on
                ' this connection.
                idFich = Convert.ToInt32(ins.ExecuteScalar(), CultureInfo.InvariantCulture)
            End Using

            ' One command per row. Orden is stored so CargarTabla lists rows in file order.
            For Each fila As FilaEp In fich.Filas
                Using it As New MySqlCommand(
                    "INSERT INTO DodoM_nde_field_ep_dia (id_fichero_nde, cod_nde, orden, total_joints, req_nde_total, joints_welded, " &
                    "required_nde,  tested, to_test, accepted, rejected, repair_done, to_repair, " &
                    "tracers_selected, tracers_to_select, remarks) " &
                    "VALUES (@id, @c, @o, @tj, @rt, @jw, @rn, @te, @tt, @ac, @re, @rd, @tr, @ts, @tsl, @rm)",
                    cnx.conexion)
                    it.CommandTimeout = TimeoutSeg
                    it.Parameters.AddWithValue("@id", idFich)
                    it.Parameters.AddWithValue("@c", fila.CodNde)
                    it.Parameters.AddWithValue("@o", fila.Orden)
                    it.Parameters.AddWithValue("@tj", ValorBd(fila.TotalJoints))
                    it.Parameters.AddWithValue("@rt", ValorBd(fila.ReqNdeTotal))
                    it.Parameters.AddWithValue("@jw", ValorBd(fila.JointsWelded))
                    it.Parameters.AddWithValue("@rn", ValorBd(fila.RequiredNde))
                    it.Parameters.AddWithValue("@te", ValorBd(fila.Tested))
                    it.Parameters.AddWithValue("@tt", ValorBd(fila.ToTest))
                    it.Parameters.AddWithValue("@ac", ValorBd(fila.Accepted))
                    it.Parameters.AddWithValue("@re", ValorBd(fila.Rejected))
                    it.Parameters.AddWithValue("@rd", ValorBd(fila.RepairDone))
                    it.Parameters.AddWithValue("@tr", ValorBd(fila.ToRepair))
                    it.Parameters.AddWithValue("@ts", ValorBd(fila.TracersSelected))
                    it.Parameters.AddWithValue("@tsl", ValorBd(fila.TracersToSelect))
                    it.Parameters.AddWithValue("@rm", If(fila.Remarks, ""))
                    it.ExecuteNonQuery()
                End Using
            Next

            ' (A) Cabeceras del mismo día con otro hash pero mismo ámbito
            sustituyoOtro = DejarUnicoFicheroDelDia(cnx, fich, idFich, authId)
            EjecutarEn(cnx, "COMMIT", Nothing)
            Catch
                EjecutarEn(cnx, "ROLLBACK", Nothing)
                Throw
            End Try

            GuardarFichero = idFich

        Finally
            cnx.CerrarConexion()
        End Try

    End Function

    ''' <summary>
    ''' (A) Garantiza que un mismo día y ámbito tengan un único fichero vigente.
    ''' Marca como eliminadas (borrado lógico) las cabeceras vigentes del mismo
    ''' día+ámbito que no sean 'idVivo' y, si hubo alguna, borra el cálculo del día.
    ''' Devuelve True si queda algo sustituido.
    ''' </summary>
    Private Function DejarUnicoFicheroDelDia(cnx As Conexion, fich As FicheroNde,
                                                idVivo As Integer,
                                                authId As Integer) As Boolean

        Dim ambNorm As String = Normalizado(fich.Ambito)

        Dim afectados As Integer
        Using sust As New MySqlCommand(
            "UPDATE DodoM_nde_field_fichero SET f_eliminar = NOW(), e_eliminar = @e " &
            "WHERE id_asunto = @a AND fecha_datos = @fd AND ambito = @amb " &
            "  AND f_eliminar IS NULL AND id_fichero_nde <> @id",
            cnx.conexion)
            sust.CommandTimeout = TimeoutSeg
            sust.Parameters.AddWithValue("@e", EmpleadoONulo(authId))
            sust.Parameters.AddWithValue("@a", fich.IdAsunto)
            sust.Parameters.AddWithValue("@fd", fich.FechaDatos.Date)
            sust.Parameters.AddWithValue("@amb", ambNorm)
            sust.Parameters.AddWithValue("@id", idVivo)
            afectados = sust.ExecuteNonQuery()
        End Using

        ' If no other header was retired, the existing calculation of the day is kept. Otherwise
        ' both calculated tables for that day and ambito are emptied, and CalcularDia has to run
        ' again.
        If afectados <= 0 Then Return False

        For Each tabla As String In {"DodoM_nde_field_dia_detalle", "DodoM_nde_field_dia"}
            EjecutarEn(cnx,
                "DELETE FROM " & tabla & " WHERE id_asunto = @a AND fecha = @d AND ambito = @amb",
                Sub(cmd)
                    cmd.Parameters.AddWithValue("@a", fich.IdAsunto)
                    cmd.Parameters.AddWithValue("@d", fich.FechaDatos.Date)
                    cmd.Parameters.AddWithValue("@amb", ambNorm)
                End Sub)
        Next

        Return True

    End Function

    ''' <summary>
    ''' Missing counts reach the database as NULL, not 0.
    ''' </summary>
    Private Function ValorBd(v As Decimal?) As Object
        If v.HasValue Then Return v.Value

        Return DBNull.Value

    End Function

    ''' <summary>
    ''' Último fichero vigente del asunto y ámbito (el de fecha más reciente).
    ''' Devuelve 0 si no hay; fechaDatos = DateTime.MinValue.
    ''' </summary>
    Public Function UltimoFicheroEp(idAsunto As Integer, ambito As String,
                                    ByRef fechaDatos As Date) As Integer

        fechaDatos = Date.MinValue

        Dim dt As DataTable = Ejecutar(
            "SELECT id_fichero_nde, fecha_datos FROM DodoM_nde_field_fichero " &
            "WHERE id_asunto = @a AND ambito = @amb AND f_eliminar IS NULL " &
            "ORDER BY fecha_datos DESC, id_fichero_nde DESC LIMIT 1",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@amb", Normalizado(ambito))
            End Sub)

        ' With no live header, fechaDatos stays MinValue. Ambito "*" matches only headers stored
        ' as "*", not those stored as "C" or "T".
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0

        fechaDatos = Convert.ToDateTime(dt.Rows(0)("fecha_datos"), CultureInfo.InvariantCulture)

        Return Convert.ToInt32(dt.Rows(0)("id_fichero_nde"), CultureInfo.InvariantCulture)

    End Function

    ''' <summary>
    ''' id_fichero_nde vigente del asunto y ámbito para una fecha datos, o 0 si el
    ''' día no tiene fichero cargado.
    ''' </summary>
    Public Function FicheroDeFecha(idAsunto As Integer, ambito As String,
                                   fecha As Date) As Integer

        ' DejarUnicoFicheroDelDia keeps one live header per day and ambito; the id order only
        ' settles a tie.
        Dim dt As DataTable = Ejecutar(
            "SELECT id_fichero_nde FROM DodoM_nde_field_fichero " &
            "WHERE id_asunto = @a AND ambito = @amb AND fecha_datos = @d " &
            "AND f_eliminar IS NULL ORDER BY id_fichero_nde DESC LIMIT 1",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@amb", Normalizado(ambito))
                cmd.Parameters.AddWithValue("@d", fecha.Date)
            End Sub)

        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0

        Return Convert.ToInt32(dt.Rows(0)("id_fichero_nde"), CultureInfo.InvariantCulture)

    End Function

    ''' <summary>
    ''' Recupera el contenido blob del fichero. Nothing si no hay fichero o se
    ''' guardó sin contenido.
    ''' </summary>
    Public Function CargarContenido(idFicheroNde As Integer) As Byte()

        Dim cnx As New Conexion(Nothing) : Dim obj As Object

        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)

            Using cmd As New MySqlCommand(
                "SELECT contenido FROM DodoM_nde_field_fichero WHERE id_fichero_nde = @id",
                cnx.conexion)
                cmd.CommandTimeout = TimeoutSeg
                cmd.Parameters.AddWithValue("@id", idFicheroNde)

                obj = cmd.ExecuteScalar()
            End Using

            If obj Is Nothing OrElse obj Is DBNull.Value Then Return Nothing
            Return CType(obj, Byte())

        Finally
            cnx.CerrarConexion()
        End Try

    End Function

    ''' <summary>
    ''' Valores que el DodoM_nde_field_dia guardó para una fecha datos ya calculada,
    ''' por codigo NDE, para que sigan viviendo tras salir de la pantalla y reentrar.
    ''' Las CUATRO columnas SELRIRA calculadas (pending_report, pending_lornerel,
    ''' pending_access, pending).
    ''' Vacío si aún no hay cálculo para esa fecha.
    ''' </summary>
    Public Function CargarValoresSelrira(idAsunto As Integer, fecha As Date,
                                       ambito As String) As Dictionary(Of String, Decimal?())

        Dim res As New Dictionary(Of String, Decimal?())(StringComparer.OrdinalIgnoreCase)
        Dim dt As DataTable = Ejecutar(
            "SELECT CONVERT(cod_nde USING latin1) AS cod_nde, pending_report, pending_lornerel, pending_access, pending " &
            "FROM DodoM_nde_field_dia WHERE id_asunto = @a AND fecha = @d AND ambito = @amb",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@d", fecha.Date)
                cmd.Parameters.AddWithValue("@amb", Normalizado(ambito))
            End Sub)

        ' Array order is pending_report, pending_lornerel, pending_access, pending. pending_access
        ' is NULL in every row SqlInsertDia writes.
        For Each r As DataRow In dt.Rows
            res(Convert.ToString(r("cod_nde"), CultureInfo.InvariantCulture)) _
                = New Decimal?() {
                Dec(r("pending_report")), Dec(r("pending_lornerel")),
                Dec(r("pending_access")), Dec(r("pending"))}
        Next
        Return res
    End Function

    Private Function Dec(valor As Object) As Decimal?
        If valor Is Nothing OrElse valor Is DBNull.Value Then Return Nothing
        Return Convert.ToDecimal(valor, CultureInfo.InvariantCulture)
    End Function

#End Region

#Region " Cálculo diario "

    ''' <summary>
    ''' Calcula el día de un fichero ya guardado:
    '''   1. Localiza el WDUMP vigente a la fecha: el último importado del asunto
    '''      que no sea posterior a la fecha consultada (o, si no lo hay, el más
    '''      próximo posterior).
    '''   2. Vuelca por unión lo que el WDUMP designa (PREF_Selected_Date) y lo que
    '''      ya tiene informe (PREF_Report).
    '''   3. Construye los requeridos del asunto y ámbito por código NDE con su
    '''      última remesa e informe, y los acota al día.
    '''   4. Reescribe el desglose (DodoM_nde_field_dia_detalle) y consolida
    '''      DodoM_nde_field_dia: pending_report, pending_lornerel, pending_access y
    '''      pending.
    ''' Todo en una sola CONEXION: las tablas temporales viven en la sesión.
    ''' </summary>
    ''' <param name="avisoWdump">Aviso cuando no hay WDUMP o el que corresponde dista dos días o más de la fecha.</param>
    Public Function CalcularDia(idAsunto As Integer, fecha As Date, idFicheroNde As Integer,
                                 ambito As String, authId As Integer, ByRef avisoWdump As String) As Boolean

        avisoWdump = ""

        If idAsunto <= 0 OrElse idFicheroNde <= 0 Then Return False

        Dim ambNorm As String = Normalizado(ambito)

        ' Una sola CONEXION para toda la secuencia: las tablas temporales (tmp_nde_*)
        ' son de sesión y el día entero se escribe en una sola pasada.
        Dim cnx As New Conexion(Nothing)

        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)

            ' 1. WDUMP vigente a la fecha
            Dim idWdump As Long = 0
            Dim fWdump As Date = Date.MinValue
            Dim nomW As String = ""

            ' EL WDUMP que a la fecha de calculo vale es el WDUMP VIGENTE del dia: el ultimo importado
            ' cuya f_crear no supere a la fecha datos consultada. Por encima no solo no aporta nada:
            ' produce falsos positivos sobre lo pendiente para ese dia.
            '
            ' Vale el WDUMP mas reciente que no sea POSTERIOR a la fecha consultada; si la fecha
            ' consultada fuera anterior a cualquier WDUMP se vale el mas proximo.
            Using cw As New MySqlCommand(
                "SELECT f.id_fichero_csv, f.f_crear, CONVERT(f.cod_fichero_csv USING latin1) AS nom " &
                "FROM dodoM_import_ficheros f " &
                "INNER JOIN DodoM_import_tipos_fichero tf ON tf.id_tipo_fichero = f.id_tipo_fichero " &
                "WHERE f.id_asunto = @a AND CONVERT(tf.cod_tipo_fichero USING latin1) = 'WDUMP' " &
                "ORDER BY DATE(f.f_crear) <= @d DESC, " &
                "         IF(DATE(f.f_crear) <= @d, f.id_fichero_csv, -f.id_fichero_csv) DESC LIMIT 1",
                cnx.conexion)
                cw.CommandTimeout = TimeoutSeg
                cw.Parameters.AddWithValue("@a", idAsunto)
                cw.Parameters.AddWithValue("@d", fecha.Date)

                Using rdr As MySqlDataReader = cw.ExecuteReader()
                    If rdr.Read() Then
                        idWdump = Convert.ToInt64(rdr("id_fichero_csv"), CultureInfo.InvariantCulture)
                        If Not IsDBNull(rdr("f_crear")) Then
                            fWdump = Convert.ToDateTime(rdr("f_crear"), CultureInfo.InvariantCulture)
                        End If
                        nomW = Convert.ToString(rdr("nom"), CultureInfo.InvariantCulture)
                    End If
                End Using
            End Using

            ' Sin WDUMP no sabemos qué espera LorneRel -> todas las columnas SELRIRA a
            ' cero; y un WDUMP separado del día calculado por dos días o más arrastra
            ' las cifras, que dejan de ser del día consultado.
            If idWdump <= 0 Then
                avisoWdump = "No hay ningún WDUMP importado: sin él no se sabe qué ensayos espera LorneRel y las cuatro columnas SELRIRA salen a cero."
            ElseIf fWdump <> Date.MinValue Then
                ' Distance is measured both ways: for day 10, a WDUMP of day 8 or 12 warns and one
                ' of day 9 does not. Without f_crear there is no check. The warning never stops
                ' the calculation.
                If Math.Abs((fecha.Date - fWdump.Date).TotalDays) >= 2 Then
                    avisoWdump = "El fichero es del " & fecha.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) &
                        " y el WDUMP que le corresponde es del " & fWdump.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) &
                        " (" & nomW & "): las cifras arrastran ese desfase."
                End If
            End If

            ' 2. Realidad del laboratorio por unión según el WDUMP
            EjecutarEn(cnx, SqlTempReportsWdump(idWdump > 0), Sub(cmd)
                                                                   cmd.Parameters.AddWithValue("@f", idWdump)
                                                               End Sub)

            ' 3. Los requeridos por codigo NDE con su última remesa e informe (el
            ' acotado al día se aplica a continuación).
            EjecutarEn(cnx, SqlTempRequeridos(idAsunto, ambNorm), Sub(cmd)
                                                                      cmd.Parameters.AddWithValue("@a", idAsunto)
                                                                  End Sub)

            ' 4. Lo accionable acotado al día: lo informado o remesado tras la fecha
            ' no entra.
            EjecutarEn(cnx, SqlAcotarRequeridosAlDia(), Sub(cmd)
                                                            cmd.Parameters.AddWithValue("@d", fecha.Date)
                                                        End Sub)

            ' 5. Reescritura del día
            EjecutarEn(cnx,
                "DELETE FROM DodoM_nde_field_dia_detalle WHERE id_asunto = @a AND fecha = @d AND ambito = @amb",
                Sub(cmd)
                    cmd.Parameters.AddWithValue("@a", idAsunto)
                    cmd.Parameters.AddWithValue("@d", fecha.Date)
                    cmd.Parameters.AddWithValue("@amb", ambNorm)
                End Sub)

            EjecutarEn(cnx,
                "DELETE FROM DodoM_nde_field_dia WHERE id_asunto = @a AND fecha = @d AND ambito = @amb",
                Sub(cmd)
                    cmd.Parameters.AddWithValue("@a", idAsunto)
                    cmd.Parameters.AddWithValue("@d", fecha.Date)
                    cmd.Parameters.AddWithValue("@amb", ambNorm)
                End Sub)

            ' 6. Las uniones esperadas (la espera LorneRel)
            EjecutarEn(cnx, SqlInsertDetalle(), Sub(cmd)
                                                    cmd.Parameters.AddWithValue("@a", idAsunto)
                                                    cmd.Parameters.AddWithValue("@d", fecha.Date)
                                                    cmd.Parameters.AddWithValue("@amb", ambNorm)
                                                End Sub)

            ' 7. Columnas SELRIRA por codigo NDE
            EjecutarEn(cnx, SqlInsertDia(), Sub(cmd)
                                                cmd.Parameters.AddWithValue("@a", idAsunto)
                                                cmd.Parameters.AddWithValue("@d", fecha.Date)
                                                cmd.Parameters.AddWithValue("@amb", ambNorm)
                                                cmd.Parameters.AddWithValue("@idf", idFicheroNde)
                                                cmd.Parameters.AddWithValue("@idw", If(idWdump > 0, CObj(idWdump), DBNull.Value))
                                                cmd.Parameters.AddWithValue("@fw", If(fWdump = Date.MinValue, DBNull.Value, CObj(fWdump)))
                                                cmd.Parameters.AddWithValue("@e", EmpleadoONulo(authId))
                                            End Sub)

            ' These drops run only when every step succeeded; an exception goes straight to
            ' closing the connection.
            EjecutarEn(cnx, "DROP TEMPORARY TABLE IF EXISTS tmp_nde_rq", Nothing)
            EjecutarEn(cnx, "DROP TEMPORARY TABLE IF EXISTS tmp_nde_rep", Nothing)

            Return True
        Finally
            cnx.CerrarConexion()
        End Try

    End Function

    ''' <summary>
    ''' Tabla temporal tmp_nde_rep: por unión, si el WDUMP la designa para cada
    ''' ensayo (_sel) y si ya tiene informe (_rep). Sin WDUMP queda vacía.
    ''' </summary>
    Private Function SqlTempReportsWdump(hayWdump As Boolean) As String

        Dim sb As New StringBuilder
        sb.AppendLine("DROP TEMPORARY TABLE IF EXISTS tmp_nde_rep;")

        If Not hayWdump Then
            sb.AppendLine("CREATE TEMPORARY TABLE tmp_nde_rep (")
            sb.AppendLine("  id_union INT UNSIGNED NOT NULL PRIMARY KEY,")
            sb.AppendLine(String.Join("," & vbCrLf, ColumnaWdump.Select(
                Function(p) "  " & p & "_sel TINYINT NOT NULL DEFAULT 0, " & p & "_rep TINYINT NOT NULL DEFAULT 0")))
            sb.AppendLine(") ENGINE=InnoDB;")
            Return sb.ToString()
        End If

        ' One row per union. A union spread over several CSV rows gets _sel or _rep = 1 if any of
        ' those rows has a non-blank value. Columns come from ColumnaWdump, so "rt" reads
        ' c.RT_Selected_Date and c.RT_Report. CSV rows without id_union are left out.
        sb.AppendLine("CREATE TEMPORARY TABLE tmp_nde_rep (PRIMARY KEY (id_union)) ENGINE=InnoDB AS")
        sb.AppendLine("SELECT ids.id_union,")
        sb.AppendLine(String.Join("," & vbCrLf, ColumnaWdump.Select(
            Function(p)
                Dim col As String = p.ToUpperInvariant()
                Return "  MAX(TRIM(IFNULL(CONVERT(c." & col & "_Selected_Date USING latin1), '')) <> '') AS " & p & "_sel," & vbCrLf &
                    "  MAX(TRIM(IFNULL(CONVERT(c." & col & "_Report USING latin1), '')) <> '') AS " & p & "_rep"
            End Function)))
        sb.AppendLine("FROM " & TablaWdumpCsv & " c")
        sb.AppendLine("INNER JOIN " & TablaWdumpIds & " ids ON ids.id_desglose_csv = c.id_desglose_csv")
        sb.AppendLine("WHERE c.id_fichero = @f AND ids.id_union IS NOT NULL")
        sb.AppendLine("GROUP BY ids.id_union;")
        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Espera LorneRel: una unión está lista para reporte cuando el WDUMP ya la ha
    ''' designado para el ensayo de su columna (PREF_Selected_Date, según
    ''' PrefijoWdump) y aún no tiene informe en el WDUMP (PREF_Report vacío).
    ''' </summary>
    Private Function SqlCondEsperaLorneRel() As String

        Dim cond As New Text.StringBuilder
        ' A union absent from tmp_nde_rep never waits. The CASE maps each cod_nde through
        ' PrefijoWdump, so every prefix there needs its _sel and _rep columns in ColumnaWdump. A
        ' code missing from PrefijoWdump evaluates to FALSE.
        cond.Append("(rep.id_union IS NOT NULL AND (CASE t.cod_nde ")
        For Each kv As KeyValuePair(Of String, String) In PrefijoWdump
            cond.Append("WHEN '").Append(kv.Key).Append("' THEN ").
                Append("IFNULL(rep.").Append(kv.Value).Append("_sel, 0) = 1 AND ").
                Append("IFNULL(rep.").Append(kv.Value).Append("_rep, 0) = 0 ")
        Next
        ' "RT SW" usa el mismo prefijo 'rt' que RT.
        cond.Append("ELSE FALSE END))")
        Return cond.ToString()

    End Function

    ''' <summary>
    ''' Requeridos del asunto y ámbito por codigo NDE ('RT SW' para el RT de las
    ''' uniones socket weld) con su última remesa de laboratorio, su última remesa
    ''' solo marcada y su último informe.
    ''' fecha_remesa: dato 87 de la remesa; cae a la fecha de alta de la remesa.
    ''' fecha_informe: dato 91 del informe; cae a su fecha de alta.
    ''' </summary>
    Private Function SqlTempRequeridos(idAsunto As Integer, ambito As String) As String
        ' RT on a union whose type, trimmed and upper-cased, is SW or SWB becomes "RT SW". "RT SW"
        ' is left out of the IN list because here it is derived from RT, not read from
        ' abreviatura.
        Dim sqlRETipoSW As String =
            String.Join(", ", TiposSocketWeld.Select(Function(t) "'" & t & "'"))
        Dim inCodsNde As String =
            String.Join(", ", CodsNde.Where(
                Function(c) Not c.Equals("RT SW", StringComparison.OrdinalIgnoreCase)).
            Select(Function(c) importacion_datos_cliente.SqlLiteralLatin1(c)))

        ' One row per live requirement of the asunto, keyed by id_end_requerido. Each LEFT JOIN
        ' takes the highest id_end_requerido_r_i of its kind: rirem only among laboratory remesas,
        ' rigen only among solo-marcada remesas, riinf among any link with a live report. fecha_remesa
        ' comes from characteristic 87 of the laboratory remesa and otherwise from its creation
        ' date. fecha_informe comes from characteristic 91 and otherwise from the report's
        ' creation date.
        Return "
DROP TEMPORARY TABLE IF EXISTS tmp_nde_rq;
CREATE TEMPORARY TABLE tmp_nde_rq (
  id_end_requerido INT UNSIGNED NOT NULL PRIMARY KEY,
  id_union INT UNSIGNED NOT NULL,
  id_end INT UNSIGNED NOT NULL,
  cod_nde VARCHAR(10) NOT NULL,
  id_end_remesa INT UNSIGNED NULL,
  id_end_remesa_gen INT UNSIGNED NULL,
  id_end_informe INT UNSIGNED NULL,
  fecha_remesa DATE NULL,
  fecha_informe DATE NULL,
  KEY ix_nde (cod_nde, id_union)
) ENGINE=InnoDB;

INSERT INTO tmp_nde_rq
  (id_end_requerido, id_union, id_end, cod_nde, id_end_remesa, id_end_remesa_gen, id_end_informe,
   fecha_remesa, fecha_informe)
SELECT rq.id_end_requerido, rq.id_union, rq.id_end,
       CASE WHEN CONVERT(en.abreviatura USING latin1) = 'RT'
                 AND UPPER(TRIM(CONVERT(IFNULL(tu.tipo_union, '') USING latin1))) IN (" & sqlRETipoSW & ")
            THEN 'RT SW' ELSE CONVERT(en.abreviatura USING latin1) END,
       rirem.id_end_remesa, rigen.id_end_remesa, riinf.id_end_informe,
       COALESCE(
         (SELECT STR_TO_DATE(TRIM(CONVERT(d87.valor USING latin1)), '%Y-%m-%d')
          FROM gstpr_wm_datos_caracteristicas_end_remesa d87
          WHERE d87.id_end_remesa = rirem.id_end_remesa
            AND d87.id_caracteristica = 87 AND d87.f_eliminar IS NULL
          ORDER BY d87.id_datos_caracteristicas_end_remesa DESC LIMIT 1),
         DATE(rem.f_crear)),
       COALESCE(
         (SELECT STR_TO_DATE(TRIM(CONVERT(d91.valor USING latin1)), '%Y-%m-%d')
          FROM gstpr_wm_datos_caracteristicas_end_informe d91
          WHERE d91.id_end_informe = riinf.id_end_informe
            AND d91.id_caracteristica = 91 AND d91.f_eliminar IS NULL
          ORDER BY d91.id_datos_caracteristicas_end_informe DESC LIMIT 1),
         DATE(inf.f_crear))
FROM gstpr_wm_end_requeridos rq
INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end AND en.f_eliminar IS NULL
       AND TRIM(IFNULL(CONVERT(en.abreviatura USING latin1), '')) <> ''
INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL
INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico
       AND iso.f_eliminar IS NULL AND iso.id_asunto = @a
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g
       ON g.id_datos_caracteristicas_union = (SELECT MAX(g2.id_datos_caracteristicas_union)
            FROM gstpr_wm_datos_caracteristicas_union_generales g2 WHERE g2.id_union = u.id_union AND g2.f_eliminar IS NULL)
LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union
LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo
LEFT JOIN gstpr_wm_end_requeridos_r_i rirem
       ON rirem.id_end_requerido_r_i = (
            SELECT MAX(ri2.id_end_requerido_r_i)
            FROM gstpr_wm_end_requeridos_r_i ri2
            INNER JOIN gstpr_wm_end_remesas rem2
                    ON rem2.id_end_remesa = ri2.id_end_remesa AND rem2.f_eliminar IS NULL
                   AND " & PorcentajeEndMarcajeAcciones.SqlEsRemesaLaboratorio("rem2") & "
            WHERE ri2.id_end_requerido = rq.id_end_requerido AND ri2.f_eliminar IS NULL
              AND ri2.id_end_remesa IS NOT NULL)
LEFT JOIN gstpr_wm_end_requeridos_r_i rigen
       ON rigen.id_end_requerido_r_i = (
            SELECT MAX(ri5.id_end_requerido_r_i)
            FROM gstpr_wm_end_requeridos_r_i ri5
            INNER JOIN gstpr_wm_end_remesas rem5
                    ON rem5.id_end_remesa = ri5.id_end_remesa AND rem5.f_eliminar IS NULL
                   AND " & PorcentajeEndMarcajeAcciones.SqlEsRemesaSoloMarcada("rem5") & "
            WHERE ri5.id_end_requerido = rq.id_end_requerido AND ri5.f_eliminar IS NULL
              AND ri5.id_end_remesa IS NOT NULL)
LEFT JOIN gstpr_wm_end_requeridos_r_i riinf
       ON riinf.id_end_requerido_r_i = (
            SELECT MAX(ri3.id_end_requerido_r_i)
            FROM gstpr_wm_end_requeridos_r_i ri3
            INNER JOIN gstpr_wm_end_informes inf3 ON inf3.id_end_informe = ri3.id_end_informe AND inf3.f_eliminar IS NULL
            WHERE ri3.id_end_requerido = rq.id_end_requerido AND ri3.f_eliminar IS NULL
              AND ri3.id_end_informe IS NOT NULL)
LEFT JOIN gstpr_wm_end_remesas rem
       ON rem.id_end_remesa = rirem.id_end_remesa AND rem.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_informes inf
       ON inf.id_end_informe = riinf.id_end_informe AND inf.f_eliminar IS NULL
WHERE rq.f_eliminar IS NULL
  AND CONVERT(en.abreviatura USING latin1) IN (" & inCodsNde & ")" &
SqlFiltroAmbito(idAsunto, ambito, "ub") & ";"

    End Function

    ''' <summary>
    ''' Lo accionable acotado al día: un informe posterior a la fecha no cuenta, y
    ''' lo remesado después de la fecha sin informe no entra en el día.
    ''' </summary>
    Private Function SqlAcotarRequeridosAlDia() As String
        Return "
UPDATE tmp_nde_rq SET id_end_informe = NULL, fecha_informe = NULL
 WHERE fecha_informe IS NOT NULL AND fecha_informe > @d;
DELETE FROM tmp_nde_rq
 WHERE id_end_informe IS NULL AND fecha_remesa IS NOT NULL AND fecha_remesa > @d;"
    End Function

    Private Function SqlInsertDetalle() As String
        ' Writes a requirement only if it has a report or a laboratory remesa, and only while the
        ' WDUMP has the union selected for that test with no report yet. REPORT means Dodo has no
        ' report yet; LORNEREL means Dodo has the report but the WDUMP does not. The remesa code
        ' falls back to the solo-marcada remesa for display. estado_cola is the newest live queue
        ' entry for that union and report, and NULL when there is none.
        Return "
INSERT INTO DodoM_nde_field_dia_detalle
  (id_asunto, fecha, ambito, cod_nde, categoria, id_union, id_end, id_end_requerido,
   cod_union, cod_isometrico, cod_end, cod_remesa, fecha_remesa, cod_informe, fecha_informe, estado_cola)
SELECT @a, @d, @amb, t.cod_nde,
       IF(t.id_end_informe IS NULL, 'REPORT', 'LORNEREL'),
       t.id_union, t.id_end, t.id_end_requerido,
       CONVERT(u.cod_union USING latin1), CONVERT(iso.cod_isometrico USING latin1),
       CONVERT(en.cod_end USING latin1),
       CONVERT(COALESCE(rem.cod_end_remesa, remg.cod_end_remesa) USING latin1), t.fecha_remesa,
       CONVERT(inf.cod_end_informe USING latin1), t.fecha_informe,
       (SELECT CONVERT(c.estado USING latin1) FROM DodoM_lornerel_cola_subida c
        WHERE c.id_asunto = @a AND IFNULL(c.vivo, 1) = 1
          AND c.id_union = t.id_union AND c.id_informe = t.id_end_informe
        ORDER BY c.id_cola DESC LIMIT 1)
FROM tmp_nde_rq t
INNER JOIN gstpr_wm_uniones u ON u.id_union = t.id_union
INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico
INNER JOIN gstpr_wm_end en ON en.id_end = t.id_end
LEFT JOIN tmp_nde_rep rep ON rep.id_union = t.id_union
LEFT JOIN gstpr_wm_end_remesas rem ON rem.id_end_remesa = t.id_end_remesa
LEFT JOIN gstpr_wm_end_remesas remg ON remg.id_end_remesa = t.id_end_remesa_gen
LEFT JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = t.id_end_informe
WHERE (t.id_end_informe IS NOT NULL OR t.id_end_remesa IS NOT NULL)
  AND " & SqlCondEsperaLorneRel() & ";"
    End Function

    Private Function SqlInsertDia() As String
        Return "
INSERT INTO DodoM_nde_field_dia
  (id_asunto, fecha, ambito, cod_nde, id_fichero_nde, id_fichero_wdump, f_wdump,
   pending_report, pending_lornerel, pending_access, pending, alta_report_dia, f_calculo, e_calculo)
SELECT @a, @d, @amb, ep.cod_nde, @idf, @idw, @fw,
       IFNULL(det.n_report, 0), IFNULL(det.n_lornerel, 0), NULL,
       ep.to_test - IFNULL(det.n_report, 0) - IFNULL(det.n_lornerel, 0),
       IFNULL(alta.n_alta, 0), NOW(), @e
FROM DodoM_nde_field_ep_dia ep
LEFT JOIN (
  SELECT cod_nde,
         COUNT(DISTINCT IF(categoria = 'REPORT', id_union, NULL))   AS n_report,
         COUNT(DISTINCT IF(categoria = 'LORNEREL', id_union, NULL)) AS n_lornerel
  FROM DodoM_nde_field_dia_detalle
  WHERE id_asunto = @a AND fecha = @d AND ambito = @amb
  GROUP BY cod_nde
) det ON det.cod_nde = ep.cod_nde
LEFT JOIN (
  SELECT cod_nde, COUNT(DISTINCT id_union) AS n_alta
  FROM tmp_nde_rq
  WHERE fecha_remesa = @d
  GROUP BY cod_nde
) alta ON alta.cod_nde = ep.cod_nde
WHERE ep.id_fichero_nde = @idf;"
    End Function

#End Region

#Region " Consultas para la pantalla "

    ''' <summary>
    ''' Tabla del día: las filas del EP con las columnas pendientes calculadas, si
    ''' existe cálculo.
    ''' </summary>
    Public Function CargarTabla(idAsunto As Integer, fecha As Date,
                                 idFicheroNde As Integer, ambito As String) As DataTable
        ' With no calculation for the day, pending_report, pending_lornerel and alta_report_dia
        ' read 0, while pending and pending_access stay NULL.
        Return Ejecutar(
"
SELECT ep.orden,
       CONVERT(ep.cod_nde USING latin1) AS cod_nde,
       ep.total_joints, ep.req_nde_total, ep.joints_welded, ep.required_nde,
       ep.tested, ep.to_test, ep.accepted, ep.rejected, ep.repair_done, ep.to_repair,
       ep.tracers_selected, ep.tracers_to_select,
       CONVERT(IFNULL(ep.remarks, '') USING latin1) AS remarks,
       IFNULL(d.pending_report, 0) AS pending_report,
       IFNULL(d.pending_lornerel, 0) AS pending_lornerel,
       d.pending_access,
       d.pending,
       IFNULL(d.alta_report_dia, 0) AS alta_report_dia,
       d.f_wdump
FROM DodoM_nde_field_ep_dia ep
LEFT JOIN DodoM_nde_field_dia d
       ON d.id_asunto = @a AND d.fecha = @d AND d.ambito = @amb AND d.cod_nde = ep.cod_nde
WHERE ep.id_fichero_nde = @idf
ORDER BY ep.orden, ep.cod_nde", Sub(cmd)
                                    cmd.Parameters.AddWithValue("@a", idAsunto)
                                    cmd.Parameters.AddWithValue("@d", fecha.Date)
                                    cmd.Parameters.AddWithValue("@amb", Normalizado(ambito))
                                    cmd.Parameters.AddWithValue("@idf", idFicheroNde)
                                End Sub)
    End Function

    ''' <summary>
    ''' Desglose de las uniones esperadas: isometrico / union / end requerido,
    ''' remesa / informe y cola de subida asociados.
    ''' </summary>
    Public Function CargarDesglose(idAsunto As Integer, fecha As Date, ambito As String,
                                    codNde As String, categoria As String) As DataTable

        Dim cmd As New Text.StringBuilder
        cmd.Append(
"
SELECT CONVERT(cod_nde USING latin1) AS Tipo,
       CONVERT(categoria USING latin1) AS Columna,
       CONVERT(IFNULL(cod_isometrico, '') USING latin1) AS Isometrico,
       CONVERT(IFNULL(cod_union, '') USING latin1) AS Union_,
       CONVERT(IFNULL(cod_end, '') USING latin1) AS END_,
       CONVERT(IFNULL(cod_remesa, '') USING latin1) AS Remesa,
       fecha_remesa AS F_remesa,
       CONVERT(IFNULL(cod_informe, '') USING latin1) AS Informe,
       fecha_informe AS F_informe,
       CONVERT(IFNULL(estado_cola, '') USING latin1) AS Cola,
       id_union, id_end_requerido
FROM DodoM_nde_field_dia_detalle
WHERE id_asunto = @a AND fecha = @d AND ambito = @amb")

        ' Each optional filter and its parameter are added under the same condition and must stay
        ' paired.
        If Not String.IsNullOrWhiteSpace(codNde) Then cmd.Append(" AND cod_nde = @c")
        If Not String.IsNullOrWhiteSpace(categoria) Then cmd.Append(" AND categoria = @cat")

        cmd.Append(" ORDER BY cod_nde, categoria, cod_isometrico, cod_union")

        Return Ejecutar(cmd.ToString(), Sub(c)
                                            c.Parameters.AddWithValue("@a", idAsunto)
                                            c.Parameters.AddWithValue("@d", fecha.Date)
                                            c.Parameters.AddWithValue("@amb", Normalizado(ambito))
                                            If Not String.IsNullOrWhiteSpace(codNde) Then
                                                c.Parameters.AddWithValue("@c", codNde)
                                            End If
                                            If Not String.IsNullOrWhiteSpace(categoria) Then
                                                c.Parameters.AddWithValue("@cat", categoria)
                                            End If
                                        End Sub)
    End Function

    ''' <summary>
    ''' CHECK 1 — por codigo NDE: uniones con requerido, en remesa, en remesa
    ''' genérica, con informe y liberadas, frente a lo que el EP del fichero
    ''' preveía (required_nde, tested, to_test) y a las columnas calculadas del día.
    ''' </summary>
    Public Function AuditarDodo(idAsunto As Integer, fecha As Date, ambito As String,
                                 idFicheroNde As Integer) As DataTable

        Dim sqlRETipoSW As String =
            String.Join(", ", TiposSocketWeld.Select(Function(t) "'" & t & "'"))

        ' Counts per cod_nde over all requirements of the asunto and ambito, with no IN filter on
        ' CodsNde, so codes absent from the EP show NULL EP columns. Here ri is the latest link of
        ' any kind, so remesa, generic remesa and report are judged by that single link. The EP
        ' and day columns use MAX because each holds one value per code.
        Return Ejecutar(
"
SELECT CONVERT(x.cod_nde USING latin1) AS Tipo,
       COUNT(DISTINCT x.id_union) AS Uniones_con_requerido,
       COUNT(DISTINCT IF(x.id_end_remesa IS NOT NULL AND x.remesa_generica = 0, x.id_union, NULL)) AS En_remesa,
       COUNT(DISTINCT IF(x.remesa_generica = 1, x.id_union, NULL)) AS En_remesa_generica,
       COUNT(DISTINCT IF(x.id_end_informe IS NOT NULL, x.id_union, NULL)) AS Con_informe,
       COUNT(DISTINCT IF(x.liberado = 1, x.id_union, NULL)) AS Liberadas,
       MAX(ep.required_nde) AS EP_required_nde,
       MAX(ep.tested) AS EP_tested,
       MAX(ep.to_test) AS EP_to_test,
       MAX(d.pending_report) AS Pending_report,
       MAX(d.pending_lornerel) AS Pending_lornerel
FROM (
  SELECT rq.id_union, rq.id_end_requerido, IFNULL(rq.liberado, 0) AS liberado,
         CASE WHEN CONVERT(en.abreviatura USING latin1) = 'RT'
                   AND UPPER(TRIM(CONVERT(IFNULL(tu.tipo_union, '') USING latin1))) IN (" & sqlRETipoSW & ")
              THEN 'RT SW' ELSE CONVERT(en.abreviatura USING latin1) END AS cod_nde,
         ri.id_end_remesa, ri.id_end_informe,
         IF(remu.id_end_remesa IS NOT NULL AND " & PorcentajeEndMarcajeAcciones.SqlEsRemesaSoloMarcada("remu") & ", 1, 0) AS remesa_generica
  FROM gstpr_wm_end_requeridos rq
  INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end AND en.f_eliminar IS NULL
         AND TRIM(IFNULL(CONVERT(en.abreviatura USING latin1), '')) <> ''
  INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL
  INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico
         AND iso.f_eliminar IS NULL AND iso.id_asunto = @a
  LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g
         ON g.id_datos_caracteristicas_union = (SELECT MAX(g2.id_datos_caracteristicas_union)
              FROM gstpr_wm_datos_caracteristicas_union_generales g2 WHERE g2.id_union = u.id_union AND g2.f_eliminar IS NULL)
  LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union
  LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo
  LEFT JOIN gstpr_wm_end_requeridos_r_i ri
         ON ri.id_end_requerido_r_i = (
              SELECT MAX(ri2.id_end_requerido_r_i)
              FROM gstpr_wm_end_requeridos_r_i ri2
              WHERE ri2.id_end_requerido = rq.id_end_requerido AND ri2.f_eliminar IS NULL)
  LEFT JOIN gstpr_wm_end_remesas remu
         ON remu.id_end_remesa = ri.id_end_remesa AND remu.f_eliminar IS NULL
  WHERE rq.f_eliminar IS NULL" & SqlFiltroAmbito(idAsunto, ambito, "ub") & "
) x
LEFT JOIN DodoM_nde_field_ep_dia ep ON ep.id_fichero_nde = @idf AND ep.cod_nde = x.cod_nde
LEFT JOIN DodoM_nde_field_dia d ON d.id_asunto = @a AND d.fecha = @d AND d.ambito = @amb AND d.cod_nde = x.cod_nde
GROUP BY x.cod_nde
ORDER BY x.cod_nde", Sub(cmd)
                         cmd.Parameters.AddWithValue("@a", idAsunto)
                         cmd.Parameters.AddWithValue("@d", fecha.Date)
                         cmd.Parameters.AddWithValue("@amb", Normalizado(ambito))
                         cmd.Parameters.AddWithValue("@idf", idFicheroNde)
                     End Sub)
    End Function

    ''' <summary>
    ''' CHECK 2 — WDUMP vs ep.tested: uniones con informe en el último WDUMP
    ''' importado, por codigo NDE, frente a lo que el EP del fichero da por ensayado.
    ''' </summary>
    Public Function AuditarWdump(idAsunto As Integer, ambito As String, idFicheroNde As Integer,
                                  ByRef nombreWdump As String) As DataTable
        nombreWdump = ""
        Dim idWdump As Long = 0

        ' Unlike CalcularDia, this takes the highest-id WDUMP of the asunto whatever its date.
        ' With none, it returns a DataTable without columns.
        Dim dt As DataTable = Ejecutar(
            "SELECT f.id_fichero_csv, CONVERT(f.cod_fichero_csv USING latin1) AS nom, f.f_crear " &
            "FROM dodoM_import_ficheros f " &
            "INNER JOIN DodoM_import_tipos_fichero tf ON tf.id_tipo_fichero = f.id_tipo_fichero " &
            "WHERE f.id_asunto = @a AND CONVERT(tf.cod_tipo_fichero USING latin1) = 'WDUMP' " &
            "ORDER BY f.id_fichero_csv DESC LIMIT 1",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
            End Sub)

        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return New DataTable()

        idWdump = Convert.ToInt64(dt.Rows(0)("id_fichero_csv"), CultureInfo.InvariantCulture)
        nombreWdump = Convert.ToString(dt.Rows(0)("nom"), CultureInfo.InvariantCulture)

        Dim selects As New List(Of String)
        ' Only eight codes are audited. PADLT, ORIF and RT SW are not in the list, and RT counts
        ' every RT report, socket weld unions included. Each branch counts distinct unions with a
        ' non-blank report in the chosen WDUMP, filtered by the union's location.
        For Each col As (cod As String, campo As String) In
            {("RT", "RT_Report"), ("UT", "UT_Report"), ("MT", "MT_Report"), ("PT", "PT_Report"),
             ("PMI", "PMI_Report"), ("FN", "FN_Report"), ("PWHT", "PWHT_Report"), ("HT", "HT_Report")}
            selects.Add(
"SELECT '" & col.cod & "' AS cod_nde,
        COUNT(DISTINCT IF(TRIM(IFNULL(CONVERT(c." & col.campo & " USING latin1), '')) <> '', ids.id_union, NULL)) AS con_report
 FROM DodoM_import_pm25_005_wdump_csv c
 INNER JOIN DodoM_import_pm25_005_wdump_ids ids ON ids.id_desglose_csv = c.id_desglose_csv
 LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g
        ON g.id_datos_caracteristicas_union = (SELECT MAX(g2.id_datos_caracteristicas_union)
             FROM gstpr_wm_datos_caracteristicas_union_generales g2 WHERE g2.id_union = ids.id_union AND g2.f_eliminar IS NULL)
 LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo
 WHERE c.id_fichero = @f AND ids.id_union IS NOT NULL" & SqlFiltroAmbito(idAsunto, ambito, "ub"))
        Next

        ' Dif = WDUMP unions with report minus EP tested, with a missing EP row counting as 0
        ' tested; 40 and 37 give 3.
        Return Ejecutar(
"
SELECT CONVERT(w.cod_nde USING latin1) AS Tipo,
       w.con_report AS WDUMP_con_report,
       ep.tested AS EP_tested,
       ep.to_test AS EP_to_test,
       ep.required_nde AS EP_required_nde,
       w.con_report - IFNULL(ep.tested, 0) AS Dif_report_vs_tested
FROM (" & String.Join(vbLf & "UNION ALL" & vbLf, selects) & ") w
LEFT JOIN DodoM_nde_field_ep_dia ep ON ep.id_fichero_nde = @idf AND ep.cod_nde = w.cod_nde
ORDER BY w.cod_nde",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@f", idWdump)
                cmd.Parameters.AddWithValue("@idf", idFicheroNde)
            End Sub)
    End Function

#End Region

#Region " Conexión "

    ''' <summary>Ejecuta una sentencia en la CONEXION del llamador (temporales de sesión).</summary>
    Private Sub EjecutarEn(cnx As Conexion, sql As String, bind As Action(Of MySqlCommand))

        ' Does not open the connection: the caller must hold it open. Statements here see that
        ' session's temporary tables.
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg

            bind?.Invoke(cmd)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Opens and closes its own connection on each call, so the tmp_nde_* tables of CalcularDia are
    ''' not visible here.
    ''' </summary>
    Private Function Ejecutar(sql As String, Optional bind As Action(Of MySqlCommand) = Nothing) As DataTable

        Dim dt As New DataTable : Dim cnx As New Conexion(Nothing)

        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)

            Using cmd As New MySqlCommand(sql, cnx.conexion)
                cmd.CommandTimeout = TimeoutSeg
                bind?.Invoke(cmd)

                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using

            Return dt

        Finally
            cnx.CerrarConexion()
        End Try

    End Function

    ''' <summary>
    ''' 600 seconds, ten minutes, applied to every command in the module.
    ''' </summary>
    Private Const TimeoutSeg As Integer = 600

#End Region

#Region " Modelo del fichero EP "

    ''' <summary>Fichero NDE leído del EP diario + las filas que el DodoM_nde_field_ep_dia guarda de él.</summary>
    Public Class FicheroNde
        Public Property Id As Integer
        Public Property IdAsunto As Integer
        Public Property FechaDatos As Date
        Public Property NombreFichero As String
        Public Property HashFichero As String
        Public Property Tamano As Long
        Public Property Proyecto As String
        Public Property SubConCode As String
        ''' <summary>
        ''' A header gets ambito "C" when the reader sets none.
        ''' </summary>
        Public Property Ambito As String = AmbitoCampo
        Public Property Filas As New List(Of FilaEp)
    End Class

    ''' <summary>Una fila del EP diario tal cual sale del fichero (DodoM_nde_field_ep_dia).</summary>
    Public Class FilaEp
        Public Property CodNde As String
        Public Property Orden As Integer
        Public Property TotalJoints As Decimal?
        Public Property ReqNdeTotal As Decimal?
        Public Property JointsWelded As Decimal?
        Public Property RequiredNde As Decimal?
        Public Property Tested As Decimal?
        Public Property ToTest As Decimal?
        Public Property Accepted As Decimal?
        Public Property Rejected As Decimal?
        Public Property RepairDone As Decimal?
        Public Property ToRepair As Decimal?
        Public Property TracersSelected As Decimal?
        Public Property TracersToSelect As Decimal?
        Public Property Remarks As String
    End Class

#End Region

End Module
