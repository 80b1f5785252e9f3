Imports MySqlConnector

''' <summary>
''' Records hours against a subject for an employee. Each insertarBBDD call finds the employee's
''' contract on the given date and makes sure a parte exists for the responsible person on the
''' constructor date. It then reuses or creates the historico_picajes row and adds one
''' desglose_picaje row with the hours.
''' </summary>
Public Class InsertarNobita

    Public _auth_id As String
    Public _permisos As System.Collections.ArrayList
    Public _asunto As Integer
    Public _id_cliente As Integer
    Public _responsable As Integer

    ''' <summary>
    ''' Id of the parte used by the last insertarBBDD call. It is set before the picaje inserts run,
    ''' so it keeps its value even when those inserts fail.
    ''' </summary>
    Public id_parte_nobita As String
    ''' <summary>
    ''' Set by obtener_historico_contrato and read by insertarBBDD right after. It holds the
    ''' id_historico_contrato active on the date, or Nothing when the employee has none.
    ''' </summary>
    Private id_contrato As String = Nothing
    ''' <summary>
    ''' Existing picaje id for the employee or contract, subasunto and date, filled by
    ''' obtener_historico_contrato. insertarBBDD overwrites it with the new id when it inserts one,
    ''' and the next call resets it.
    ''' </summary>
    Private id_hist_picaje As String = Nothing
    ''' <summary>
    ''' Date of the parte, fixed for each instance. It can differ from the per-call date f that goes
    ''' into f_picaje.
    ''' </summary>
    Private _fecha As String = Nothing

    ''' <summary>
    ''' asunto and id_cliente arrive as strings but are stored in Integer fields, so VB converts
    ''' them implicitly and a non-numeric value throws here.
    ''' </summary>
    Public Sub New(ByVal asunto As String, ByVal auth_id As String, ByVal id_cliente As String, ByVal responsable As Integer, ByVal fecha As String)
        _asunto = asunto
        _auth_id = auth_id
        _id_cliente = id_cliente
        _responsable = responsable
        _fecha = fecha
    End Sub

    ''' <summary>
    ''' Calls obtener_historico_contrato first because the branch below depends on the two fields it
    ''' sets. Errors are not rethrown: the method rolls back, shows a message box and returns
    ''' normally, so the caller gets no error back.
    ''' </summary>
    Public Sub insertarBBDD(e As String, ByVal id_subasunto As String, ByVal f As String, ByVal id_tipo_hora As String, ByVal hr As Double) 'f = date
        obtener_historico_contrato(e, f, id_subasunto)
        Dim cn As New Conexion(Nothing)
        Dim dr As MySqlDataReader

        Dim aviso As Integer = 0
        Dim id_cont As String = ""
        Dim cod_empl As String = ""

        ' In VB a String compared with Nothing is also equal when it is empty, so both Nothing and
        ' "" take this branch. Without a contract the picaje is keyed by employee and aviso = 1
        ' sets is_pdte_revisar. With a contract the employee column is left null.
        If id_contrato = Nothing Then
            ' The literal "null" is a marker that becomes DBNull.Value when the parameters are
            ' bound below.
            id_cont = "null"
            cod_empl = e
            aviso = 1
        Else
            id_cont = id_contrato
            cod_empl = "null"
        End If

        If cn.IsOpen() = False Then cn.AbrirConexion(True)

        Try

            'Comprobamos si existe el parte de novita, si no existe lo creamos.
            ' fh_parte_hora = fecha y todo lo demas 1.
            Dim aparte As String = crear_parte_novita(_responsable, _fecha)
            ' The parte is looked up or created before BeginTransaction, so it is outside the
            ' transaction and stays even if the inserts below are rolled back. It uses
            ' _responsable and _fecha, not e and f.
            id_parte_nobita = aparte
            'Inicio Transaccion
            cn.myTrans = cn.conexion.BeginTransaction()


            Dim sentencia As String = ""

            'Comprobamos si ya existe el picaje porque es GRANDE o mediano pero tiene subasunto
            'Primero insertamos el picaje. si el no existe

            If id_hist_picaje = "0" Or id_hist_picaje = Nothing Then
                'insertamos el picaje.
                sentencia = "INSERT INTO historico_picajes (id_historico_contrato, id_empleado, revision, id_subasunto, f_picaje, observaciones, id_empleado_creacion, fh_creacion_picaje, is_pdte_revisar, origen_picaje, id_parte_hora) VALUES (@id_cont, @cod_empl, 1, @id_subasunto, @f, Null, @auth_id, NOW(), @aviso, 'Darwing', @aparte);"
                Using cmd As New MySqlCommand(sentencia, cn.conexion, cn.myTrans)
                    cmd.Parameters.AddWithValue("@id_cont", If(id_cont = "null", CObj(DBNull.Value), CObj(id_cont)))
                    cmd.Parameters.AddWithValue("@cod_empl", If(cod_empl = "null", CObj(DBNull.Value), CObj(cod_empl)))
                    ' An empty subasunto is stored as NULL.
                    cmd.Parameters.AddWithValue("@id_subasunto", If(id_subasunto = "", CObj(DBNull.Value), CObj(id_subasunto)))
                    cmd.Parameters.AddWithValue("@f", f)
                    cmd.Parameters.AddWithValue("@auth_id", _auth_id)
                    cmd.Parameters.AddWithValue("@aviso", aviso)
                    cmd.Parameters.AddWithValue("@aparte", aparte)
                    cmd.ExecuteNonQuery()
                End Using

                'Aqui obtenemos el ultimo ID_historico_picaje
                dr = cn.Consulta_nobita("SELECT LAST_INSERT_ID() AS ult;")
                ' LAST_INSERT_ID is tracked per MySQL connection, so this read depends on
                ' Consulta_nobita running on the session that did the insert. The & "" turns the
                ' value into a string.
                While dr.Read = True
                    id_hist_picaje = dr.Item("ult") & ""
                End While
                dr.Close()

            End If

            'insertamos la hora.
            sentencia = ""
            ' Each call adds one breakdown row even when the picaje already existed, so two calls
            ' for the same hour type and day give two rows under one picaje.
            sentencia = sentencia & " INSERT INTO desglose_picaje (id_historico_picaje, id_tipo_hora, horas) VALUES (@id_hist_picaje, @id_tipo_hora, @horas); "
            Using cmd As New MySqlCommand(sentencia, cn.conexion, cn.myTrans)
                cmd.Parameters.AddWithValue("@id_hist_picaje", id_hist_picaje)
                cmd.Parameters.AddWithValue("@id_tipo_hora", id_tipo_hora)
                cmd.Parameters.AddWithValue("@horas", hr)
                cmd.ExecuteNonQuery()
            End Using

            'Confirmamos
            cn.myTrans.Commit()
            cn.CerrarConexion()
        Catch ex As Exception
            Try
                ' Rollback is tried only if a transaction was started and the connection is still
                ' open. Any error from the rollback is swallowed, so the original message is still
                ' shown.
                If cn.myTrans IsNot Nothing AndAlso cn.conexion.State = ConnectionState.Open Then
                    cn.myTrans.Rollback()
                End If
            Catch
            End Try
            MsgBox("No se ha podido insertar el picaje: " & ex.Message)
        Finally
            ' dr stays Nothing when no new picaje was inserted, hence the null check.
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
            cn.CerrarConexion()
        End Try

    End Sub

    ''' <summary>
    ''' Resets both fields, then finds the contract active on fecha, meaning f_alta &lt;= fecha and
    ''' f_baja is on or after it or null. It then looks for an existing picaje for that subasunto
    ''' and date, by contract when one exists and by employee otherwise. cod_empleado is a Long, so
    ''' the string passed by insertarBBDD is converted on the call.
    ''' </summary>
    Private Sub obtener_historico_contrato(cod_empleado As Long, fecha As String, subasunto As String)
        'Obtenemos el id_historico_contrato.
        'La logica debería ser de esta manera:
        '1.- Si hay histórico de contrato, buscamos el subasunto si existe en el picaje.
        'Ponemos el id_historico de contrato 
        id_contrato = Nothing
        id_hist_picaje = Nothing
        Dim cn As New Conexion(Nothing)
        If cn.IsOpen() = False Then cn.AbrirConexion(True)
        Dim lector As MySqlDataReader
        Try

        Dim sentencia As String = "SELECT 
                                               e.cod_empleado,
                                               e.cod_RRHH,
                                               CONCAT(e.apellidos, ', ', e.nombre) AS nombre_completo,
                                               GROUP_CONCAT(IF(l.num_corto IS NOT NULL AND l.num_largo IS NOT NULL, CONCAT(IFNULL(l.num_corto, ''), IF(l.num_corto IS NULL OR l.num_largo IS NULL, '', ' - ') , IFNULL(l.num_largo, '')), 'N/A')) AS tlf_empleado,
                                               cc.id_centro_cotizacion,
                                               IF(cc.centro_cotizacion IS NOT NULL, CONCAT(cc.centro_cotizacion, ' (', emp.empresa, ')'),NULL) AS centro_cotizacion,
                                               CONCAT(IFNULL(IF(hc.h <> 'H','S',hc.h), ''),IFNULL(hc.id_contrato, '')) AS retribucion,
                                               IF(hc.d_i <> 'I','D',hc.d_i) AS d_i,
                                               hc.id_historico_contrato,
                                         z.email,
                                               If(hc.f_baja IS NULL, if(hc.f_alta > NOW(), 'Prevision de entrada', if(hc.f_alta < NOW(),'Alta', 'Sin Histórico')),if(hc.f_baja < NOW(),'En Cartera', 'Alta (con Baja planificada)')) as estado_empleado,
                                               hc.f_alta,
                                               hc.f_baja
                                FROM empleados AS e 
                                INNER JOIN historico_contratos AS hc ON hc.cod_empleado=e.cod_empleado AND (@fecha >= hc.f_alta AND (@fecha <= hc.f_baja OR hc.f_baja IS NULL))
                                LEFT JOIN centros_cotizacion AS cc ON cc.id_centro_cotizacion = hc.id_centro_cotizacion
                                LEFT JOIN empresas AS emp ON emp.cod_empresa = cc.cod_empresa
                                LEFT JOIN emails_zimbra AS z ON z.id_email = e.id_email
                                LEFT JOIN historico_lineas_empleados AS hl On hl.id_empleado = e.cod_empleado AND hl.f_fin IS NULL
                                LEFT JOIN lineas_telefonicas AS l On l.id_linea = hl.id_linea
                                WHERE e.cod_empleado = @cod_empleado GROUP BY e.cod_empleado
                                ORDER BY e.apellidos ASC, e.nombre ASC"


        Using cmd As New MySqlCommand(sentencia, cn.conexion)
            cmd.Parameters.AddWithValue("@fecha", fecha)
            cmd.Parameters.AddWithValue("@cod_empleado", cod_empleado)
            lector = cmd.ExecuteReader()

            ' The WHERE and GROUP BY fix a single cod_empleado, so at most one row comes back
            ' here.
            While lector.Read = True
                id_contrato = lector.Item("id_historico_contrato")
            End While
            lector.Close()
        End Using

        ' For example, when no contract covers the date, no row is read, id_contrato stays Nothing
        ' and the picaje is searched by id_empleado instead.
        If id_contrato = "" Or id_contrato = Nothing Then
            sentencia = "SELECT 
                                id_hist_picaje
                                FROM historico_picajes 
                                WHERE id_empleado = @cod_empleado AND id_subasunto = @subasunto AND f_picaje = @fecha"

            Using cmd As New MySqlCommand(sentencia, cn.conexion)
                cmd.Parameters.AddWithValue("@cod_empleado", cod_empleado)
                cmd.Parameters.AddWithValue("@subasunto", subasunto)
                cmd.Parameters.AddWithValue("@fecha", fecha)
                lector = cmd.ExecuteReader()
                While lector.Read = True
                    ' If several picajes match, the last one read is kept.
                    id_hist_picaje = IIf(IsNothing(lector.Item("id_hist_picaje")), 0, lector.Item("id_hist_picaje"))
                End While
                lector.Close()
            End Using
        Else
            sentencia = "SELECT 
                                id_hist_picaje
                                FROM historico_picajes 
                                WHERE id_historico_contrato = @id_contrato AND id_subasunto = @subasunto AND f_picaje = @fecha"

            Using cmd As New MySqlCommand(sentencia, cn.conexion)
                cmd.Parameters.AddWithValue("@id_contrato", id_contrato)
                cmd.Parameters.AddWithValue("@subasunto", subasunto)
                cmd.Parameters.AddWithValue("@fecha", fecha)
                lector = cmd.ExecuteReader()
                While lector.Read = True
                    id_hist_picaje = IIf(IsNothing(lector.Item("id_hist_picaje")), 0, lector.Item("id_hist_picaje"))
                End While
                lector.Close()
            End Using
        End If

        Finally
            If lector IsNot Nothing AndAlso Not lector.IsClosed Then lector.Close()
            cn.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the id_parte_hora of the parte for that date and encargado, creating the parte when
    ''' it is missing. The lookup connection is closed before any insert is made.
    ''' </summary>
    Public Function crear_parte_novita(encargado As Integer, fecha As String) As String

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_parte As String = ""
        Dim cn As New Conexion(Nothing)
        If cn.IsOpen() = False Then cn.AbrirConexion(True)
        Try
            Using cmd As New MySqlCommand("SELECT id_parte_hora FROM partes_horas WHERE fh_parte_hora = @fecha AND id_empleado_parte= @encargado", cn.conexion)
                cmd.Parameters.AddWithValue("@fecha", fecha)
                cmd.Parameters.AddWithValue("@encargado", encargado)
                Dim resultado As Object = cmd.ExecuteScalar()
                ' ExecuteScalar returns Nothing when no row matches and DBNull when the column is
                ' null. Both leave id_parte empty, so a new parte is created.
                If resultado IsNot Nothing AndAlso Not IsDBNull(resultado) Then id_parte = resultado.ToString()
            End Using
        Finally
            cn.CerrarConexion()
        End Try

        If id_parte = "" Then
            Dim dtdraft As New DataTable
            dtdraft.Columns.Add("fh_parte_hora")
            dtdraft.Columns.Add("id_empleado_parte")
            dtdraft.Rows.Add(fecha, encargado)
            ' A one-row DataTable whose column names match partes_horas columns is passed in, and
            ' the value insert_tabla returns is used as the new id.
            id_parte = f.insert_tabla(dtdraft, "partes_horas")
        End If

        Return id_parte
    End Function

End Class
