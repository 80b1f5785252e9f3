' Records in DodoM_wm_union_baja_hist each deletion or restoration of a union, tagged with the
' acting user and the screen it came from. SqlInsertEvento builds a single INSERT ... SELECT with
' every value inlined as text. Registrar runs it through funciones.ejecutar_insert and drops any
' error.
Imports System.Globalization

''' <summary>
''' Histórico de bajas / restauraciones de uniones (tabla DodoM_wm_union_baja_hist).
''' </summary>
Public Module WmUnionBajaHist
    Public Const AccionEliminar As String = "ELIMINAR"
    Public Const AccionRestaurar As String = "RESTAURAR"
    Public Const OrigenWmProduccion As String = "wm_produccion"
    Public Const OrigenConfigUniones As String = "config_uniones"

    ''' <summary>
    ''' Codes are copied from the union and isometric rows at insert time. When no union has that
    ''' id, the SELECT returns no row and nothing is inserted. The LEFT JOIN keeps the row when the
    ''' isometric is missing, leaving id_asunto NULL and cod_isometrico empty.
    ''' </summary>
    Public Function SqlInsertEvento(
        ByVal idUnion As Integer,
        ByVal authId As String,
        ByVal accion As String,
        ByVal origen As String) As String

        ' Negative ids become 0; the value is numeric, so it is written without quotes.
        Dim ida As String = Math.Max(0, idUnion).ToString(CultureInfo.InvariantCulture)
        Dim e_id As String = SqlAuth(authId)
        Dim acc As String = SqlLit(If(accion, "").Trim().ToUpperInvariant())
        Dim orig As String = SqlLit(If(origen, "").Trim())
        Return "INSERT INTO DodoM_wm_union_baja_hist (" & vbCrLf &
               "  id_union, id_asunto, id_isometrico, cod_union, cod_isometrico," & vbCrLf &
               "  accion, e_accion, f_accion, origen" & vbCrLf &
               ")" & vbCrLf &
               "SELECT" & vbCrLf &
               "  u.id_union," & vbCrLf &
               "  i.id_asunto," & vbCrLf &
               "  u.id_isometrico," & vbCrLf &
               "  CONVERT(IFNULL(u.cod_union, '') USING latin1)," & vbCrLf &
               "  CONVERT(IFNULL(i.cod_isometrico, '') USING latin1)," & vbCrLf &
               "  " & acc & "," & vbCrLf &
               "  " & e_id & "," & vbCrLf &
               "  NOW(3)," & vbCrLf &
               "  " & orig & vbCrLf &
               "FROM gstpr_wm_uniones u" & vbCrLf &
               "LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico" & vbCrLf &
               "WHERE u.id_union = " & ida & vbCrLf &
               "LIMIT 1"
    End Function

    ''' <summary>Registra el evento (ejecuta INSERT). Si falla, se ignora para no bloquear la baja/restauración.</summary>
    Public Sub Registrar(
        ByVal funciones As Funciones,
        ByVal idUnion As Integer,
        ByVal authId As String,
        ByVal accion As String,
        ByVal origen As String)

        ' Ids of 0 or less and blank actions are skipped without touching the database.
        If funciones Is Nothing OrElse idUnion <= 0 Then Exit Sub
        Dim a As String = If(accion, "").Trim().ToUpperInvariant()
        If a.Length = 0 Then Exit Sub
        Try
            funciones.ejecutar_insert(SqlInsertEvento(idUnion, authId, a, origen))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only a positive integer is written as a number: " 42 " gives 42, while "0", "abc" or Nothing
    ''' give the SQL keyword NULL.
    ''' </summary>
    Private Function SqlAuth(ByVal authId As String) As String
        Dim v As Integer
        If Integer.TryParse(If(authId, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, v) AndAlso v > 0 Then
            Return v.ToString(CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

    Private Function SqlLit(ByVal valor As String) As String
        If valor Is Nothing Then Return "NULL"
        ' Backslashes and single quotes are each doubled inside the quotes, so a'b\c becomes
        ' 'a''b\\c'.
        Return "'" & valor.Replace("\", "\\").Replace("'", "''") & "'"
    End Function
End Module
