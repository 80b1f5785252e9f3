' Writes an audit row for a marking action into the table named by TablaAccionMarcaje.
' RegistrarAccion checks a ContextoAccionMarcaje, normalizes its type and channel through
' PorcentajeEndActividadMarcajeConsultas, and puts only the fields that are set into a Hashtable.
' HashtableAFilaDatos turns that Hashtable into a one-row DataTable, which Funciones.insert_tabla
' inserts. RegistrarAccionesBulk makes one RegistrarAccion call per selected item, with the rest
' of the context shared. Insert failures are swallowed, so logging never interrupts the caller.
Imports System.Collections

''' <summary>
''' Registro opcional en <c>DodoM_pe_accion_marcaje</c> alineado con <c>DodoLog</c> del mismo acto.
''' </summary>
Public Module PorcentajeEndActividadMarcajeRegistro

    Public Const TablaAccionMarcaje As String = "DodoM_pe_accion_marcaje"

    ''' <summary>Inserta filas en <c>DodoM_pe_accion_marcaje</c>.</summary>
    Public Sub RegistrarAccion(funciones As Funciones, authId As String, ctx As ContextoAccionMarcaje)
        ' No row is written unless the asunto id is above zero; a null funciones or context also
        ' exits silently.
        If funciones Is Nothing OrElse ctx Is Nothing OrElse ctx.IdAsunto <= 0 Then Exit Sub
        Dim tipo = PorcentajeEndActividadMarcajeConsultas.NormalizarTipoAccion(ctx.TipoAccion)
        ' If normalization yields an empty type, the action is not recorded.
        If tipo = "" Then Exit Sub
        Dim canal = PorcentajeEndActividadMarcajeConsultas.NormalizarCanalUi(ctx.CanalUi)
        ' The author id fills e_crear; a null, blank or whitespace-only id skips the row.
        Dim aut = (If(authId, "")).Trim()
        If aut = "" Then Exit Sub
        ' These columns are always present; f_crear takes the local time from Now when the row is
        ' built.
        Dim hsh As New Hashtable From {
            {"id_asunto", ctx.IdAsunto},
            {"tipo_accion", tipo},
            {"canal_ui", canal},
            {"e_crear", aut},
            {"f_crear", Now}
        }
        ' Optional fields are added only when set: strings must be non-empty after trimming,
        ' integers greater than zero, so a blank or zero value leaves that column out of the
        ' insert entirely.
        Dim proc = (If(ctx.Procedimiento, "")).Trim()
        If proc <> "" Then hsh("procedimiento") = proc
        Dim tabAf = (If(ctx.TablaAfectada, "")).Trim()
        If tabAf <> "" Then hsh("tabla_afectada") = tabAf
        If ctx.IdUnion > 0 Then hsh("id_union") = ctx.IdUnion
        If ctx.IdEnd > 0 Then hsh("id_end") = ctx.IdEnd
        If ctx.IdEndRequerido > 0 Then hsh("id_end_requerido") = ctx.IdEndRequerido
        If ctx.IdEndRequeridoRi > 0 Then hsh("id_end_requerido_r_i") = ctx.IdEndRequeridoRi
        If ctx.IdEndRemesa > 0 Then hsh("id_end_remesa") = ctx.IdEndRemesa
        If ctx.IdEndInforme > 0 Then hsh("id_end_informe") = ctx.IdEndInforme
        Dim codUnion = (If(ctx.CodUnion, "")).Trim()
        If codUnion <> "" Then hsh("cod_union") = codUnion
        Dim codEnd = (If(ctx.CodEnd, "")).Trim()
        If codEnd <> "" Then hsh("cod_end") = codEnd
        Dim codIso = (If(ctx.CodIsometrico, "")).Trim()
        If codIso <> "" Then hsh("cod_isometrico") = codIso
        Dim codEndR = (If(ctx.CodEndRemesa, "")).Trim()
        If codEndR <> "" Then hsh("cod_end_remesa") = codEndR
        Dim codEndIn = (If(ctx.CodEndInforme, "")).Trim()
        If codEndIn <> "" Then hsh("cod_end_informe") = codEndIn
        Dim det = (If(ctx.Detalle, "")).Trim()
        If det <> "" Then
            ' Detail is cut to its first 500 characters, so a 620-character text keeps characters
            ' 0 through 499.
            If det.Length > 500 Then det = det.Substring(0, 500)
            hsh("detalle") = det
        End If
        Dim ids = (If(ctx.IdsAfectados, "")).Trim()
        If ids <> "" Then hsh("ids_afectados") = ids
        If ctx.IdDodoLog > 0 Then hsh("id_dodo_log") = ctx.IdDodoLog
        Try
            ' Any exception from building or inserting the row is caught and discarded, so a
            ' failed log never reaches the caller.
            funciones.insert_tabla(HashtableAFilaDatos(hsh), TablaAccionMarcaje)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Construye una fila compatible con <c>Funciones.insert_tabla</c>.
    ''' </summary>
    Private Function HashtableAFilaDatos(hsh As Hashtable) As DataTable
        ' A null or empty Hashtable yields a DataTable with no columns and no row.
        Dim dt As New DataTable()
        If hsh Is Nothing OrElse hsh.Count = 0 Then
            Return dt
        End If
        ' Each column's type follows its value: Date and Integer keep their type, while anything
        ' else, including Nothing or DBNull, becomes String. Hashtable key order is not defined,
        ' so column order is not fixed.
        For Each clave In hsh.Keys
            Dim nombre = Convert.ToString(clave, System.Globalization.CultureInfo.InvariantCulture)
            ' Keys whose text is empty, or that repeat an existing column name, are skipped.
            If nombre = "" OrElse dt.Columns.Contains(nombre) Then
                Continue For
            End If
            Dim val = hsh(clave)
            If val Is Nothing OrElse val Is DBNull.Value Then
                dt.Columns.Add(nombre, GetType(String))
            ElseIf TypeOf val Is Date Then
                dt.Columns.Add(nombre, GetType(Date))
            ElseIf TypeOf val Is Integer Then
                dt.Columns.Add(nombre, GetType(Integer))
            Else
                dt.Columns.Add(nombre, GetType(String))
            End If
        Next
        Dim row = dt.NewRow()
        For Each col As DataColumn In dt.Columns
            Dim v = hsh(col.ColumnName)
            ' A value whose invariant text is exactly "Null" is stored as DBNull, so that literal
            ' string becomes a database null.
            If v Is Nothing OrElse v Is DBNull.Value OrElse Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture) = "Null" Then
                row(col) = DBNull.Value
            Else
                row(col) = v
            End If
        Next
        dt.Rows.Add(row)
        Return dt
    End Function

    ' ---------- Atajos para acciones comunes ----------

    ''' <summary>
    ''' Registra acciones bulk sobre una selección de uniones; <c>IdEnd</c> por fila se aporta dentro de cada <c>MarcajeItemInforme</c>.
    ''' </summary>
    Public Sub RegistrarAccionesBulk(funciones As Funciones, authId As String, idAsunto As Integer,
                                     tipoAccion As String, canalUi As String,
                                     procedimiento As String, tablaAfectada As String,
                                     items As IEnumerable(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme),
                                     Optional detalle As String = "",
                                     Optional codEnd As String = "",
                                     Optional idRemesa As Integer = 0,
                                     Optional codRemesa As String = "",
                                     Optional idInforme As Integer = 0,
                                     Optional codInforme As String = "")
        ' A null sequence writes nothing; items with IdUnion of zero or below are skipped one by
        ' one.
        If items Is Nothing Then Exit Sub
        For Each it In items
            If it.IdUnion <= 0 Then Continue For
            ' Union, End and required-End ids come from each item, while remesa, informe, codes
            ' and detail are shared by every row. IdEndRequeridoRi, CodUnion, CodIsometrico,
            ' IdsAfectados and IdDodoLog stay unset, so those columns are omitted. Each call still
            ' goes through RegistrarAccion's checks, so a non-positive asunto id or a blank authId
            ' yields no rows at all.
            RegistrarAccion(funciones, authId, New ContextoAccionMarcaje With {
                .IdAsunto = idAsunto, .TipoAccion = tipoAccion, .CanalUi = canalUi,
                .Procedimiento = procedimiento, .TablaAfectada = tablaAfectada,
                .IdUnion = it.IdUnion, .IdEnd = it.IdEnd, .IdEndRequerido = it.IdEndRequerido,
                .IdEndRemesa = idRemesa, .IdEndInforme = idInforme,
                .CodEnd = codEnd, .CodEndRemesa = codRemesa, .CodEndInforme = codInforme,
                .Detalle = detalle
            })
        Next
    End Sub

    ''' <summary>Contexto de una acción sobre <c>DodoM_pe_accion_marcaje</c>.</summary>
    Public NotInheritable Class ContextoAccionMarcaje
        ''' <summary>
        ''' Has no default, so a context built without it has zero and is ignored by
        ''' RegistrarAccion.
        ''' </summary>
        Property IdAsunto As Integer
        Property TipoAccion As String = ""
        ''' <summary>
        ''' The default channel text still passes through NormalizarCanalUi before it is stored.
        ''' </summary>
        Property CanalUi As String = "DESCONOCIDO"

        Property Procedimiento As String = ""
        Property TablaAfectada As String = ""

        ''' <summary>
        ''' Integer ids left at zero mean "not set" and are not written.
        ''' </summary>
        Property IdUnion As Integer
        Property IdEnd As Integer
        Property IdEndRequerido As Integer
        Property IdEndRequeridoRi As Integer
        Property IdEndRemesa As Integer
        Property IdEndInforme As Integer

        Property CodUnion As String = ""
        Property CodEnd As String = ""
        Property CodIsometrico As String = ""
        Property CodEndRemesa As String = ""
        Property CodEndInforme As String = ""

        Property Detalle As String = ""
        Property IdsAfectados As String = ""

        ''' <summary>
        ''' When positive, this id ties the row to the DodoLog entry of the same action.
        ''' </summary>
        Property IdDodoLog As Integer
    End Class

End Module
