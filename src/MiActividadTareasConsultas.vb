''' <summary>
''' Reads and writes personal pending tasks for one asunto, and builds the labels and reference
''' texts the screens show for them. CargarTareas sends a filtered SQL query through
''' Funciones.Consulta_datatable and turns each row into a TareaItem with LeerFila and the *Db
''' readers, which map missing columns and nulls to empty values. New tasks and edits pass
''' ValidarNuevaTarea and go to returning_update_multiple as a Hashtable. Concluding, reopening and
''' deleting are single UPDATE statements. Deletion only stamps f_eliminar, so every task query here
''' filters on f_eliminar IS NULL.
''' </summary>
Public Module MiActividadTareasConsultas

    ''' <summary>
    ''' Only GuardarNuevaAsync and ActualizarTareaAsync use this constant. The SQL in CargarTareas,
    ''' ConcluirTarea, ReabrirTarea, EliminarTarea, ContarPendientes and TablaTareasDisponible names
    ''' the table directly, so renaming the table means changing both places.
    ''' </summary>
    Public Const TablaTarea As String = "DodoM_tarea_pendiente"
    ''' <summary>
    ''' ValidarNuevaTarea measures the text against this limit after trimming, so surrounding spaces
    ''' do not count.
    ''' </summary>
    Public Const MaxTextoTarea As Integer = 500

    ''' <summary>
    ''' CargarTareas picks its person filter from this value: the assignee, the creator, or either
    ''' of them. Any value outside the three members falls back to the Asignadas filter.
    ''' </summary>
    Public Enum VistaTareas
        Asignadas = 0
        Creadas = 1
        Ambas = 2
    End Enum

    ''' <summary>
    ''' Stored in origen_tipo as upper-case text. NormalizarOrigen trims and upper-cases any input
    ''' before it is compared with these values or written.
    ''' </summary>
    Public Const OrigenUnion As String = "UNION"
    Public Const OrigenAlcance As String = "ALCANCE"
    Public Const OrigenRemesa As String = "REMESA"
    Public Const OrigenInforme As String = "INFORME"
    Public Const OrigenLorneRel As String = "LORNEREL"
    Public Const OrigenCircuito As String = "CIRCUITO"
    Public Const OrigenIsometrico As String = "ISOMETRICO"
    Public Const OrigenSpool As String = "SPOOL"
    Public Const OrigenMaterial As String = "MATERIAL"
    Public Const OrigenLibre As String = "LIBRE"

    ''' <summary>
    ''' Matching ignores case and surrounding spaces because the input is normalized first, so "
    ''' spool " gives "Spool". An unknown origin is returned only trimmed, with its case kept:
    ''' "otro" stays "otro". Nothing or empty input gives an empty string.
    ''' </summary>
    Public Function EtiquetaOrigen(ByVal origen As String) As String
        Select Case NormalizarOrigen(origen)
            Case OrigenUnion
                Return "Unión"
            Case OrigenAlcance
                Return "Alcance"
            Case OrigenRemesa
                Return "Remesa"
            Case OrigenInforme
                Return "Informe"
            Case OrigenLorneRel
                Return "LorneRel"
            Case OrigenCircuito
                Return "Circuito"
            Case OrigenIsometrico
                Return "Isométrico"
            Case OrigenSpool
                Return "Spool"
            Case OrigenMaterial
                Return "Material"
            Case OrigenLibre
                Return "Libre"
            Case Else
                Return If(origen, String.Empty).Trim()
        End Select
    End Function

    ''' <summary>
    ''' Only 1 and 3 have their own labels. Every other value falls into Case Else, including 2 and
    ''' values such as 0 or 7 that were never clamped, so they show as "Media".
    ''' </summary>
    Public Function EtiquetaPrioridad(ByVal prioridad As Integer) As String
        Select Case prioridad
            Case 1
                Return "Alta"
            Case 3
                Return "Baja"
            Case Else
                Return "Media"
        End Select
    End Function

    Public Function NormalizarOrigen(ByVal origen As String) As String
        Return If(origen, String.Empty).Trim().ToUpperInvariant()
    End Function

    ''' <summary>Construye un texto de referencia a partir de códigos para mostrar en pantalla.</summary>
    Public Function ReferenciaUnion(ByVal codIsometrico As String, ByVal codUnion As String, ByVal codEnd As String) As String
        Dim partes As New List(Of String)
        Dim iso As String = If(codIsometrico, String.Empty).Trim()
        Dim uni As String = If(codUnion, String.Empty).Trim()
        Dim ends As String = If(codEnd, String.Empty).Trim()
        If iso <> String.Empty Then partes.Add(iso)
        If uni <> String.Empty Then partes.Add("unión " & uni)
        If ends <> String.Empty Then partes.Add(ends)
        Return String.Join(" · ", partes)
    End Function

    ''' <summary>
    ''' With an empty or blank code only the word is returned, so the reference is never empty.
    ''' </summary>
    Public Function ReferenciaRemesa(ByVal codRemesa As String) As String
        Dim cod As String = If(codRemesa, String.Empty).Trim()
        If cod = String.Empty Then Return "Remesa"
        Return "Remesa " & cod
    End Function

    Public Function ReferenciaInforme(ByVal codInforme As String) As String
        Dim cod As String = If(codInforme, String.Empty).Trim()
        If cod = String.Empty Then Return "Informe"
        Return "Informe " & cod
    End Function

    ''' <summary>Resuelve el ID de remesa a partir del código de la pantalla (clave estable).</summary>
    Public Function ResolverIdRemesaPorCodigo(ByVal funciones As Funciones, ByVal idAsunto As Integer, ByVal codRemesa As String) As Integer
        Return ResolverIdPorCodigo(funciones, idAsunto, "gstpr_wm_end_remesas", "id_end_remesa", "cod_end_remesa", codRemesa)
    End Function

    ''' <summary>Resuelve el ID de informe a partir del código de la pantalla (clave estable).</summary>
    Public Function ResolverIdInformePorCodigo(ByVal funciones As Funciones, ByVal idAsunto As Integer, ByVal codInforme As String) As Integer
        Return ResolverIdPorCodigo(funciones, idAsunto, "gstpr_wm_end_informes", "id_end_informe", "cod_end_informe", codInforme)
    End Function

    ''' <summary>
    ''' Returns 0 both for "not found" and for any failure, because the Catch swallows query errors.
    ''' Callers must therefore treat 0 as "no id". Table and column names are concatenated into the
    ''' SQL as given, and the two public wrappers pass fixed names. Among rows of the asunto that
    ''' are not deleted, both codes are converted to latin1 before they are compared. When several
    ''' rows share the code, ORDER BY id DESC LIMIT 1 picks the highest id.
    ''' </summary>
    Private Function ResolverIdPorCodigo(ByVal funciones As Funciones, ByVal idAsunto As Integer, ByVal tabla As String,
        ByVal campoId As String, ByVal campoCod As String, ByVal codigo As String) As Integer
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return 0
        Dim cod As String = If(codigo, String.Empty).Trim()
        If cod = String.Empty Then Return 0
        Dim codSql As String = TextoLiteralSql(cod)
        Dim sql As String = "SELECT " & campoId & " AS id FROM " & tabla & " WHERE id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & " AND f_eliminar IS NULL AND CONVERT(" & campoCod & " USING latin1) = CONVERT('" & codSql & "' USING latin1) ORDER BY " & campoId & " DESC LIMIT 1"
        Try
            Dim dt As Data.DataTable = funciones.Consulta_datatable(sql)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0
            Return EnteroDb(dt.Rows(0), "id")
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Limits a reference to 200 characters. A 250-character text becomes its first 197 characters
    ''' plus "…", which is 198 characters in all. A text of exactly 200 characters is kept whole.
    ''' </summary>
    Public Function AjustarReferencia(ByVal referencia As String) As String
        Dim txt As String = If(referencia, String.Empty).Trim()
        If txt.Length <= 200 Then Return txt
        Return txt.Substring(0, 197) & "…"
    End Function

    ''' <summary>
    ''' One row of CargarTareas as filled by LeerFila. Each nullable link id is Nothing when its
    ''' column is null, missing or not above zero.
    ''' </summary>
    Public NotInheritable Class TareaItem
        Public Property Id As Integer
        Public Property IdAsunto As Integer
        Public Property EAsignado As String = String.Empty
        Public Property NombreAsignado As String = String.Empty
        Public Property OrigenTipo As String = String.Empty
        Public Property IdUnion As Integer?
        Public Property IdEnd As Integer?
        Public Property IdEndRequerido As Integer?
        Public Property IdEndRemesa As Integer?
        Public Property IdEndInforme As Integer?
        Public Property IdAlcance As Integer?
        Public Property IdColaLorneRel As Long?
        Public Property IdCircuito As Integer?
        Public Property IdIsometrico As Integer?
        Public Property IdTramo As Integer?
        Public Property IdMaterial As Integer?
        Public Property CodIsometrico As String = String.Empty
        Public Property Referencia As String = String.Empty
        Public Property Texto As String = String.Empty
        ''' <summary>
        ''' 2 is the default, but LeerFila always overwrites this with a value clamped to 1–3.
        ''' </summary>
        Public Property Prioridad As Integer = 2
        Public Property FechaPrevista As Date?
        Public Property FCrear As Date?
        Public Property ECrear As String = String.Empty
        Public Property NombreCreador As String = String.Empty
        Public Property FConcluir As Date?
        Public Property EConcluir As String = String.Empty

        Public ReadOnly Property Pendiente As Boolean
            Get
                ' A task counts as pending only while it has no conclusion timestamp. ReabrirTarea
                ' clears that timestamp again.
                Return Not FConcluir.HasValue
            End Get
        End Property

        Public ReadOnly Property Vencida As Boolean
            Get
                ' Compares date parts with the client's Date.Today, so a task due today is not
                ' overdue until the next day. ContarPendientes with soloVencidas applies the same
                ' strict "before today" rule, but with the server's CURDATE().
                Return Pendiente AndAlso FechaPrevista.HasValue AndAlso FechaPrevista.Value.Date < Date.Today
            End Get
        End Property

        Public ReadOnly Property SinFecha As Boolean
            Get
                Return Not FechaPrevista.HasValue
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Links to attach to a new task. Numeric ids use 0 to mean "no link": GuardarNuevaAsync writes
    ''' only values above zero.
    ''' </summary>
    Public NotInheritable Class ContextoNuevaTarea
        Public Property OrigenTipo As String = OrigenLibre
        Public Property IdUnion As Integer
        Public Property IdEnd As Integer
        Public Property IdEndRequerido As Integer
        Public Property IdEndRemesa As Integer
        Public Property IdEndInforme As Integer
        Public Property IdAlcance As Integer
        Public Property IdColaLorneRel As Long
        Public Property IdCircuito As Integer
        Public Property IdIsometrico As Integer
        Public Property IdTramo As Integer
        Public Property IdMaterial As Integer
        Public Property CodIsometrico As String = String.Empty
        Public Property Referencia As String = String.Empty
    End Class

    Public NotInheritable Class EmpleadoAsignable
        Public Property Cod As String = String.Empty
        Public Property Nombre As String = String.Empty

        ''' <summary>
        ''' Returns Nombre, which CargarEmpleadosAsignables already fills as "name (code)", so list
        ''' controls bound to these objects show both.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Nombre
        End Function
    End Class

    ''' <summary>
    ''' Returns an empty list when funciones is Nothing, idAsunto is not positive, or the employee
    ''' code is blank, without querying. The code is escaped and placed into the person filter
    ''' chosen by vista. Names come from two LEFT JOINs on empleados as "apellidos, nombre", with
    ''' the comma only when nombre is not empty. A task whose employee is missing still appears, and
    ''' LeerFila then falls back to the code.
    ''' </summary>
    Public Function CargarTareas(ByVal funciones As Funciones, ByVal idAsunto As Integer, ByVal codEmpleado As String,
        ByVal vista As VistaTareas, Optional ByVal incluirConcluidas As Boolean = False,
        Optional ByVal diasConcluidas As Integer = 30) As List(Of TareaItem)

        Dim lista As New List(Of TareaItem)
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return lista

        Dim cod As String = If(codEmpleado, String.Empty).Trim()
        If cod = String.Empty Then Return lista

        Dim codSql As String = TextoLiteralSql(cod)
        Dim filtroPersona As String
        Select Case vista
            Case VistaTareas.Creadas
                filtroPersona = "t.e_crear = '" & codSql & "'"
            Case VistaTareas.Ambas
                filtroPersona = "(t.e_asignado = '" & codSql & "' OR t.e_crear = '" & codSql & "')"
            Case Else
                filtroPersona = "t.e_asignado = '" & codSql & "'"
        End Select

        Dim sql As String =
            "SELECT t.*, " &
            "CONVERT(TRIM(CONCAT(IFNULL(ea.apellidos, ''), " &
            "CASE WHEN IFNULL(ea.nombre, '') <> '' THEN CONCAT(', ', ea.nombre) ELSE '' END)) " &
            "USING latin1) AS nombre_asignado, " &
            "CONVERT(TRIM(CONCAT(IFNULL(ec.apellidos, ''), " &
            "CASE WHEN IFNULL(ec.nombre, '') <> '' THEN CONCAT(', ', ec.nombre) ELSE '' END)) " &
            "USING latin1) AS nombre_creador " &
            "FROM DodoM_tarea_pendiente t " &
            "LEFT JOIN empleados ea ON ea.cod_empleado = t.e_asignado " &
            "LEFT JOIN empleados ec ON ec.cod_empleado = t.e_crear " &
            "WHERE t.id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & " " &
            "AND t.f_eliminar IS NULL AND " & filtroPersona & " "

        ' Without incluirConcluidas only pending tasks are loaded. With it and diasConcluidas =
        ' 30, tasks concluded within the last 30 days of the server's NOW() are added. With
        ' diasConcluidas of 0 or less there is no limit on f_concluir, so every concluded task is
        ' included.
        If Not incluirConcluidas Then
            sql &= "AND t.f_concluir IS NULL "
        ElseIf diasConcluidas > 0 Then
            sql &= "AND (t.f_concluir IS NULL OR t.f_concluir >= DATE_SUB(NOW(), INTERVAL " & diasConcluidas.ToString(Globalization.CultureInfo.InvariantCulture) & " DAY)) "
        End If

        ' Undated tasks sort last because NULL is replaced by a far-future date. Within a date,
        ' priority 1 comes first, and among equal priorities the newest created task comes first.
        sql &= "ORDER BY IFNULL(t.fecha_prevista, '9999-12-31') ASC, t.prioridad ASC, t.f_crear DESC"

        Dim dt As Data.DataTable = funciones.Consulta_datatable(sql)
        If dt Is Nothing Then Return lista

        For Each row As Data.DataRow In dt.Rows
            lista.Add(LeerFila(row))
        Next
        Return lista
    End Function

    ''' <summary>Cuenta pendientes por fecha prevista (requiere ya filtrado por usuario/asunto).</summary>
    Public Function ContarPendientesPorFecha(ByVal tareas As IEnumerable(Of TareaItem)) As Dictionary(Of Date, Integer)
        Dim mapa As New Dictionary(Of Date, Integer)
        For Each t As TareaItem In If(tareas, Enumerable.Empty(Of TareaItem)())
            If Not t.Pendiente Then Continue For
            If Not t.FechaPrevista.HasValue Then Continue For
            Dim d As Date = t.FechaPrevista.Value.Date
            If mapa.ContainsKey(d) Then
                mapa(d) += 1
            Else
                mapa(d) = 1
            End If
        Next
        Return mapa
    End Function

    ''' <summary>
    ''' Employees qualify through the permission slug either granted directly or through a role. The
    ''' UNION removes duplicate user ids, so each employee appears once, sorted by the built name.
    ''' </summary>
    Public Function CargarEmpleadosAsignables(ByVal funciones As Funciones) As List(Of EmpleadoAsignable)
        Dim lista As New List(Of EmpleadoAsignable)
        If funciones Is Nothing Then Return lista

        Dim sql As String =
            "SELECT e.cod_empleado, " &
            "CONVERT(TRIM(CONCAT(IFNULL(e.apellidos, ''), " &
            "CASE WHEN IFNULL(e.nombre, '') <> '' THEN CONCAT(', ', e.nombre) ELSE '' END)) " &
            "USING latin1) AS nom " &
            "FROM empleados e " &
            "WHERE e.cod_empleado IN (" &
            "SELECT pu.user_id FROM permission_user pu " &
            "INNER JOIN permissions p ON p.id = pu.permission_id AND p.slug = 'acceso_jalnovio' " &
            "UNION " &
            "SELECT ru.user_id FROM role_user ru " &
            "INNER JOIN permission_role pr ON pr.role_id = ru.role_id " &
            "INNER JOIN permissions p2 ON p2.id = pr.permission_id AND p2.slug = 'acceso_jalnovio') " &
            "ORDER BY nom"

        Dim dt As Data.DataTable = funciones.Consulta_datatable(sql)
        If dt Is Nothing Then Return lista

        For Each row As Data.DataRow In dt.Rows
            Dim cod As String = TextoDb(row, "cod_empleado")
            ' Rows without a code are dropped, and an empty name falls back to the code. With
            ' apellidos "Pérez", nombre "Ana" and code "E1" the entry reads "Pérez, Ana (E1)".
            ' With no name at all it reads "E1 (E1)".
            If cod = String.Empty Then Continue For
            Dim nombre As String = TextoDb(row, "nom")
            If nombre = String.Empty Then nombre = cod
            lista.Add(New EmpleadoAsignable With {.Cod = cod, .Nombre = nombre & " (" & cod & ")"})
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Returns the first message that applies, in order: empty text, text too long, no assignee. An
    ''' empty string means the values are valid. Both create and update depend on this to guarantee
    ''' texto and asignado are not Nothing before they call Trim on them.
    ''' </summary>
    Public Function ValidarNuevaTarea(ByVal texto As String, ByVal asignado As String) As String
        Dim txt As String = If(texto, String.Empty).Trim()
        If txt = String.Empty Then Return "Escriba el texto de la tarea."

        If txt.Length > MaxTextoTarea Then
            Return "El texto no puede superar " & MaxTextoTarea.ToString(Globalization.CultureInfo.InvariantCulture) & " caracteres."
        End If

        If If(asignado, String.Empty).Trim() = String.Empty Then
            Return "Indique a quién se asigna la tarea."
        End If

        Return String.Empty
    End Function

    ''' <summary>Crea una tarea y devuelve el ID y mensaje de error.</summary>
    Public Async Function GuardarNuevaAsync(ByVal funciones As Funciones, ByVal authId As String, ByVal idAsunto As Integer,
        ByVal asignadoA As String, ByVal ctx As ContextoNuevaTarea, ByVal texto As String, ByVal prioridad As Integer,
        ByVal fechaPrevista As Date?) As Task(Of (Id As Integer, Mensaje As String))

        ' Validation runs before the funciones and asunto check, so a bad text is reported even
        ' when the asunto is invalid. It must also precede the Hashtable, whose texto.Trim and
        ' asignadoA.Trim would fail on Nothing.
        Dim msg As String = ValidarNuevaTarea(texto, asignadoA)
        If msg <> String.Empty Then Return (0, msg)
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return (0, "Asunto no válido.")

        ' A missing context behaves as a free task: origin LIBRE and no linked ids.
        Dim c As ContextoNuevaTarea = If(ctx, New ContextoNuevaTarea())

        Dim tabla As String = TablaTarea
        ' f_crear uses the client clock (Now), while ConcluirTarea and EliminarTarea stamp with
        ' the server's NOW(). Priority is clamped to 1–3, so 0 is stored as 1 and 5 as 3.
        Dim ht As New Hashtable From {
            {"e_crear", If(authId, String.Empty).Trim()},
            {"f_crear", Now},
            {"id_asunto", idAsunto},
            {"e_asignado", asignadoA.Trim()},
            {"origen_tipo", NormalizarOrigen(If(c.OrigenTipo, OrigenLibre))},
            {"texto", texto.Trim()},
            {"prioridad", Math.Max(1, Math.Min(3, prioridad))}
        }

        If c.IdUnion > 0 Then ht("id_union") = c.IdUnion
        If c.IdEnd > 0 Then ht("id_end") = c.IdEnd
        If c.IdEndRequerido > 0 Then ht("id_end_requerido") = c.IdEndRequerido
        If c.IdEndRemesa > 0 Then ht("id_end_remesa") = c.IdEndRemesa
        If c.IdEndInforme > 0 Then ht("id_end_informe") = c.IdEndInforme
        If c.IdAlcance > 0 Then ht("id_alcance") = c.IdAlcance
        If c.IdColaLorneRel > 0 Then ht("id_cola_lornerel") = c.IdColaLorneRel
        If c.IdCircuito > 0 Then ht("id_circuito") = c.IdCircuito
        If c.IdIsometrico > 0 Then ht("id_isometrico") = c.IdIsometrico
        If c.IdTramo > 0 Then ht("id_tramo") = c.IdTramo
        If c.IdMaterial > 0 Then ht("id_material") = c.IdMaterial

        Dim codIso As String = If(c.CodIsometrico, String.Empty).Trim()
        If codIso <> String.Empty Then ht("cod_isometrico") = codIso

        Dim referencia As String = AjustarReferencia(c.Referencia)
        If referencia <> String.Empty Then ht("referencia") = referencia

        ' The key is always present. Without a date it carries the text "Null", and
        ' returning_update_multiple decides how that text is written.
        If fechaPrevista.HasValue Then
            ht("fecha_prevista") = fechaPrevista.Value.Date
        Else
            ht("fecha_prevista") = "Null"
        End If

        Try
            Dim nt As Data.DataTable = Await funciones.returning_update_multiple(New List(Of Hashtable) From {ht},
                tabla, "id_tarea", New Data.DataTable, "tarea_pendiente")
            Dim nuevoId As Integer = 0
            ' The new id comes from the table returned by returning_update_multiple. If that table
            ' is empty or lacks id_tarea, the result is (0, "") — success with an unknown id — so
            ' callers cannot rely on a non-zero id alone.
            If nt IsNot Nothing AndAlso nt.Rows.Count > 0 AndAlso nt.Columns.Contains("id_tarea") Then
                nuevoId = EnteroDb(nt.Rows(0), "id_tarea")
            End If
            Return (nuevoId, String.Empty)
        Catch ex As Exception
            Return (0, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Changes only text, priority, due date and assignee. Origin, links and creation data are left
    ''' untouched. Here the funciones and id check comes before validation, the reverse of
    ''' GuardarNuevaAsync. The id_tarea entry identifies the row, and its column name is also passed
    ''' as the key argument. An empty string means success, otherwise the exception message is
    ''' returned.
    ''' </summary>
    Public Async Function ActualizarTareaAsync(ByVal funciones As Funciones, ByVal idTarea As Integer,
        ByVal texto As String, ByVal prioridad As Integer, ByVal fechaPrevista As Date?, ByVal asignadoA As String) As Task(Of String)

        If funciones Is Nothing OrElse idTarea <= 0 Then Return "Tarea no válida."

        Dim msg As String = ValidarNuevaTarea(texto, asignadoA)
        If msg <> String.Empty Then Return msg

        Try
            Dim ht As New Hashtable From {
                {"id_tarea", idTarea},
                {"texto", texto.Trim()},
                {"prioridad", Math.Max(1, Math.Min(3, prioridad))},
                {"e_asignado", asignadoA.Trim()}
            }
            ht.Add("fecha_prevista", If(fechaPrevista.HasValue, CObj(fechaPrevista.Value.Date), "Null"))

            Await funciones.returning_update_multiple(New List(Of Hashtable) From {ht},
                TablaTarea, "id_tarea", New Data.DataTable, "tarea_pendiente")
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Public Function ConcluirTarea(ByVal funciones As Funciones, ByVal authId As String, ByVal idTarea As Integer) As String
        If funciones Is Nothing OrElse idTarea <= 0 Then Return "Tarea no válida."
        Try
            ' Also requires f_concluir IS NULL, so concluding an already concluded task keeps the
            ' first time and person. Success is reported even when no row matched.
            funciones.ejecutar_update("UPDATE DodoM_tarea_pendiente SET f_concluir = NOW(), e_concluir = '" &
                TextoLiteralSql(If(authId, String.Empty).Trim()) & "' WHERE id_tarea = " & idTarea.ToString(Globalization.CultureInfo.InvariantCulture) &
                " AND f_eliminar IS NULL AND f_concluir IS NULL")
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Public Function ReabrirTarea(ByVal funciones As Funciones, ByVal idTarea As Integer) As String
        If funciones Is Nothing OrElse idTarea <= 0 Then Return "Tarea no válida."
        Try
            ' Clears both the time and the person, which makes Pendiente true again. Deleted tasks
            ' are not reopened.
            funciones.ejecutar_update("UPDATE DodoM_tarea_pendiente SET f_concluir = NULL, e_concluir = NULL " &
                "WHERE id_tarea = " & idTarea.ToString(Globalization.CultureInfo.InvariantCulture) & " AND f_eliminar IS NULL")
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Public Function EliminarTarea(ByVal funciones As Funciones, ByVal authId As String, ByVal idTarea As Integer) As String
        If funciones Is Nothing OrElse idTarea <= 0 Then Return "Tarea no válida."
        Try
            ' Soft delete: the row stays, stamped with the time and person, and the f_eliminar
            ' filters elsewhere hide it. A second call changes nothing because of the f_eliminar
            ' IS NULL condition.
            funciones.ejecutar_update("UPDATE DodoM_tarea_pendiente SET f_eliminar = NOW(), e_eliminar = '" &
                TextoLiteralSql(If(authId, String.Empty).Trim()) & "' WHERE id_tarea = " & idTarea.ToString(Globalization.CultureInfo.InvariantCulture) &
                " AND f_eliminar IS NULL")
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Counts only pending, non-deleted tasks assigned to the employee, without the Creadas or
    ''' Ambas views. Invalid input gives 0 without querying. Unlike the other write and check
    ''' methods, query errors are not caught here.
    ''' </summary>
    Public Function ContarPendientes(ByVal funciones As Funciones, ByVal idAsunto As Integer, ByVal codEmpleado As String,
        Optional ByVal soloVencidas As Boolean = False) As Integer
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return 0
        Dim cod As String = If(codEmpleado, String.Empty).Trim()
        If cod = String.Empty Then Return 0

        Dim sql As String = "SELECT COUNT(*) AS n FROM DodoM_tarea_pendiente " &
            "WHERE id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & " " &
            "AND f_eliminar IS NULL AND f_concluir IS NULL " &
            "AND e_asignado = '" & TextoLiteralSql(cod) & "'"
        If soloVencidas Then
            ' Undated tasks are excluded explicitly, and a task due today is not counted because
            ' the comparison is strict.
            sql &= " AND fecha_prevista IS NOT NULL AND fecha_prevista < CURDATE()"
        End If

        Dim dt As Data.DataTable = funciones.Consulta_datatable(sql)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0
        Return EnteroDb(dt.Rows(0), "n")
    End Function

    ''' <summary>
    ''' Checks for the table in the current schema, so callers can tell whether it exists before
    ''' running the other methods. Any error is reported as False.
    ''' </summary>
    Public Function TablaTareasDisponible(ByVal funciones As Funciones) As Boolean
        If funciones Is Nothing Then Return False
        Try
            Dim dt As Data.DataTable = funciones.Consulta_datatable(
                "SELECT 1 FROM information_schema.TABLES " &
                "WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'DodoM_tarea_pendiente' LIMIT 1")
            Return dt IsNot Nothing AndAlso dt.Rows.Count > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Priority is clamped to 1–3. A null or missing priority reads as 0 and becomes 1, not the
    ''' class default of 2. Empty joined names fall back to the employee codes.
    ''' </summary>
    Private Function LeerFila(ByVal row As Data.DataRow) As TareaItem
        Dim item As New TareaItem With {
            .Id = EnteroDb(row, "id_tarea"),
            .IdAsunto = EnteroDb(row, "id_asunto"),
            .EAsignado = TextoDb(row, "e_asignado"),
            .NombreAsignado = TextoDb(row, "nombre_asignado"),
            .OrigenTipo = TextoDb(row, "origen_tipo"),
            .CodIsometrico = TextoDb(row, "cod_isometrico"),
            .Referencia = TextoDb(row, "referencia"),
            .Texto = TextoDb(row, "texto"),
            .Prioridad = Math.Max(1, Math.Min(3, EnteroDb(row, "prioridad"))),
            .ECrear = TextoDb(row, "e_crear"),
            .NombreCreador = TextoDb(row, "nombre_creador"),
            .EConcluir = TextoDb(row, "e_concluir")
        }
        item.IdUnion = EnteroNuloDb(row, "id_union")
        item.IdEnd = EnteroNuloDb(row, "id_end")
        item.IdEndRequerido = EnteroNuloDb(row, "id_end_requerido")
        item.IdEndRemesa = EnteroNuloDb(row, "id_end_remesa")
        item.IdEndInforme = EnteroNuloDb(row, "id_end_informe")
        item.IdAlcance = EnteroNuloDb(row, "id_alcance")
        item.IdCircuito = EnteroNuloDb(row, "id_circuito")
        item.IdIsometrico = EnteroNuloDb(row, "id_isometrico")
        item.IdTramo = EnteroNuloDb(row, "id_tramo")
        item.IdMaterial = EnteroNuloDb(row, "id_material")
        ' The LorneRel queue ID is read as Long. Zero or negative values leave it as Nothing,
        ' matching EnteroNuloDb.
        Dim colaEp As Long = LargoDb(row, "id_cola_lornerel")
        If colaEp > 0 Then item.IdColaLorneRel = colaEp
        item.FechaPrevista = FechaNulaDb(row, "fecha_prevista")
        item.FCrear = FechaHoraNulaDb(row, "f_crear")
        item.FConcluir = FechaHoraNulaDb(row, "f_concluir")

        If item.NombreAsignado = String.Empty Then item.NombreAsignado = item.EAsignado
        If item.NombreCreador = String.Empty Then item.NombreCreador = item.ECrear

        Return item
    End Function

    ''' <summary>
    ''' A missing column or DBNull gives an empty string. Other values are converted with the
    ''' invariant culture and trimmed.
    ''' </summary>
    Private Function TextoDb(ByVal row As Data.DataRow, ByVal col As String) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return String.Empty
        Return Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Parses the value's invariant text as a plain integer. Null, a missing column or text that is
    ''' not a whole number, such as a decimal "2.5", gives 0.
    ''' </summary>
    Private Function EnteroDb(ByVal row As Data.DataRow, ByVal col As String) As Integer
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return 0
        Dim valor As Integer = 0
        Integer.TryParse(Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture),
            Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, valor)
        Return valor
    End Function

    Private Function LargoDb(ByVal row As Data.DataRow, ByVal col As String) As Long
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return 0
        Dim valor As Long = 0
        Long.TryParse(Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture),
            Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, valor)
        Return valor
    End Function

    ''' <summary>
    ''' Maps 0 and negatives to Nothing, so a stored 0 and a null column look the same to callers.
    ''' </summary>
    Private Function EnteroNuloDb(ByVal row As Data.DataRow, ByVal col As String) As Integer?
        Dim valor As Integer = EnteroDb(row, col)
        If valor <= 0 Then Return Nothing
        Return valor
    End Function

    ''' <summary>
    ''' Round-trips the value through invariant text and keeps only the date part. Unparseable text
    ''' gives Nothing.
    ''' </summary>
    Private Function FechaNulaDb(ByVal row As Data.DataRow, ByVal col As String) As Date?
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return Nothing
        Dim valor As Date
        If Date.TryParse(Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture),
                Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, valor) Then
            Return valor.Date
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same as FechaNulaDb but keeps the time of day, for creation and conclusion timestamps.
    ''' </summary>
    Private Function FechaHoraNulaDb(ByVal row As Data.DataRow, ByVal col As String) As Date?
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return Nothing
        Dim valor As Date
        If Date.TryParse(Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture),
                Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, valor) Then
            Return valor
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Doubles backslashes and single quotes so the value can be placed between single quotes in
    ''' the SQL built here. For example, O'Neil becomes O''Neil. Callers add the surrounding quotes
    ''' themselves.
    ''' </summary>
    Private Function TextoLiteralSql(ByVal valor As String) As String
        Return If(valor, String.Empty).Replace("\", "\\").Replace("'", "''")
    End Function

End Module
