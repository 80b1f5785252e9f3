Imports System.Globalization
Imports MySqlConnector

Partial Public Class Funciones

    ''' <summary>
    ''' Estados de fabricación de gstpr_wm_estados_fabricacion que se escriben en
    ''' id_estado_fabricacion (las mismas fases que usa DesgloseProduccionInversiones).
    ''' </summary>
    Public Enum enum_estado_fab
        Punteado = 3
        Soldado = 4
    End Enum

    ''' <summary>
    ''' Ejecuta una o varias sentencias (INSERT/UPDATE ... RETURNING, SELECT) en una conexión propia
    ''' y devuelve el último conjunto de filas. Los errores llegan al llamador, que los registra.
    ''' </summary>
    Public Async Function ejecutar_sql_multiple(sql As String) As Task(Of DataTable)
        Return Await Task.Run(Function()
                                  Dim dt As New DataTable
                                  Dim cn As New Conexion(Nothing)
                                  Try
                                      cn.AbrirConexion(False)
                                      Using cmd As New MySqlCommand(sql, cn.conexion)
                                          Using dr As MySqlDataReader = cmd.ExecuteReader()
                                              Do
                                                  If dr.FieldCount > 0 Then
                                                      dt = New DataTable
                                                      dt.Load(dr)
                                                  ElseIf Not dr.NextResult() Then
                                                      Exit Do
                                                  End If
                                              Loop Until dr.IsClosed
                                          End Using
                                      End Using
                                  Finally
                                      cn.CerrarConexion()
                                  End Try
                                  Return dt
                              End Function)
    End Function

    ''' <summary>
    ''' Filtra una tabla con una expresión de DataView cuyos @parámetros se sustituyen por literales
    ''' (fechas, números y textos). Con distintas = True quita las filas repetidas.
    ''' </summary>
    Public Function FiltrarDataTableGestionPoab(tabla As DataTable, filtro As String, parametros As Dictionary(Of String, Object), distintas As Boolean) As DataTable
        Dim expresion As String = filtro
        If parametros IsNot Nothing Then
            ' Los nombres más largos primero, para que @f no pise a @f_desde.
            For Each p In parametros.OrderByDescending(Function(x) x.Key.Length)
                Dim literal As String
                If p.Value Is Nothing OrElse IsDBNull(p.Value) Then
                    literal = "NULL"
                ElseIf TypeOf p.Value Is Date Then
                    literal = "#" & CDate(p.Value).ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "#"
                ElseIf TypeOf p.Value Is String OrElse TypeOf p.Value Is Char Then
                    literal = "'" & p.Value.ToString().Replace("'", "''") & "'"
                ElseIf TypeOf p.Value Is Boolean Then
                    literal = If(CBool(p.Value), "true", "false")
                Else
                    literal = Convert.ToString(p.Value, CultureInfo.InvariantCulture)
                End If
                expresion = expresion.Replace(p.Key, literal)
            Next
        End If
        Dim vista As New DataView(tabla)
        vista.RowFilter = expresion
        Dim columnas As String() = tabla.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray()
        Return vista.ToTable(distintas, columnas)
    End Function

    ''' <summary>
    ''' Intro en un TextBox registrado: evita el pitido y ejecuta la acción asociada.
    ''' </summary>
    Public Shared Sub leerEnter(sender As Object, e As KeyEventArgs, accion As Action(Of Object, EventArgs))
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            If accion IsNot Nothing Then accion(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Salida de un ListBox registrado: ejecuta la acción asociada.
    ''' </summary>
    Public Shared Sub LeerLeave(sender As Object, e As EventArgs, accion As Action(Of Object, EventArgs))
        If accion IsNot Nothing Then accion(sender, e)
    End Sub

    ''' <summary>
    ''' Quita todos los controles del contenedor y los libera; Controls.Clear solo los quita.
    ''' </summary>
    Public Shared Sub LimpiarYLiberarControles(host As Control)
        Dim anteriores(host.Controls.Count - 1) As Control
        host.Controls.CopyTo(anteriores, 0)
        host.Controls.Clear()
        For Each c As Control In anteriores
            c.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Encierra entre corchetes los comodines de LIKE de un RowFilter (*, %, [ y ]) para que se
    ''' busquen como texto; las comillas las dobla quien arma el filtro.
    ''' </summary>
    Public Shared Function EscaparComodinesLike(texto As String) As String
        Dim sb As New System.Text.StringBuilder(texto.Length)
        For Each c As Char In texto
            If c = "*"c OrElse c = "%"c OrElse c = "["c OrElse c = "]"c Then
                sb.Append("["c).Append(c).Append("]"c)
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Marca el botón como único seleccionado de su contenedor (Tag 1 y PaleGreen); los demás
    ''' botones del mismo contenedor quedan a Tag 0.
    ''' </summary>
    Private Sub marcar_boton_unico(bt As Button)
        If bt Is Nothing Then Return
        If bt.Parent IsNot Nothing Then
            For Each otro As Button In ObtenerControles(Of Button)(bt.Parent)
                otro.Tag = 0
                otro.BackColor = Color.Transparent
            Next
        End If
        bt.Tag = 1
        bt.BackColor = Color.PaleGreen
    End Sub

    ''' <summary>Subasunto de incidencia pulsado: queda como el único activo.</summary>
    Public Sub clic_boton(sender As Object, e As MouseEventArgs)
        marcar_boton_unico(TryCast(sender, Button))
    End Sub

    ''' <summary>Subasunto del asunto pulsado: queda como el único activo.</summary>
    Public Sub seleccionar_subasunto(sender As Object, e As MouseEventArgs)
        marcar_boton_unico(TryCast(sender, Button))
    End Sub

    ''' <summary>
    ''' Tipo de ausencia: un clic la activa (sola en su grupo) y otro clic la desactiva, para volver
    ''' de los subasuntos de incidencias a los del asunto.
    ''' </summary>
    Public Sub mover_boton(sender As Object, e As MouseEventArgs)
        Dim bt As Button = TryCast(sender, Button)
        If bt Is Nothing Then Return
        If CStr(bt.Tag) = "1" Then
            bt.Tag = 0
            bt.BackColor = Color.Transparent
        Else
            marcar_boton_unico(bt)
        End If
    End Sub

    ''' <summary>
    ''' Botón de elemento o diámetro del configurador de uniones: busca en el formulario activo (o en
    ''' los abiertos) el botón con ese nombre y lo deja como el único seleccionado de su panel.
    ''' </summary>
    Public Sub crear_cj_form(nombre As String)
        Dim formularios As New List(Of Form)
        If Form.ActiveForm IsNot Nothing Then formularios.Add(Form.ActiveForm)
        formularios.AddRange(Application.OpenForms.Cast(Of Form)().Where(Function(f) Not formularios.Contains(f)))
        For Each f As Form In formularios
            Dim encontrados = f.Controls.Find(nombre, True).OfType(Of Button)().ToList()
            If encontrados.Count > 0 Then
                For Each bt As Button In encontrados
                    marcar_boton_unico(bt)
                    ' El configurador también lee la elección en AccessibleDescription.
                    For Each otro As Button In ObtenerControles(Of Button)(If(bt.Parent, bt))
                        otro.AccessibleDescription = "0"
                    Next
                    bt.AccessibleDescription = "1"
                Next
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Deja en file_array la plantilla de libro vacío (.xlsx) que se rellena como resumen.
    ''' </summary>
    Public Function descargar_plantilla_de_excel(ByRef file_array As Byte()) As Boolean
        file_array = My.Resources.LibroVacio
        Return file_array IsNot Nothing AndAlso file_array.Length > 0
    End Function

    ''' <summary>
    ''' Welding book del asunto. El ámbito sale de los ids: unidad (1), isométrico del contenedor (2),
    ''' circuito (3) o todo el proyecto (0). Devuelve True al terminar.
    ''' </summary>
    Public Async Function EnsayosweldingbookAsync(id_unidad As Integer, id_circuito As Integer, es_solo_campo As Boolean, es_solvirel As Boolean, contenedor As ContenedorDeListas) As Task(Of Boolean)
        Dim id_iso As Integer = contenedor.id_ISO
        Dim modo As Integer = If(id_unidad <> -1, 1, If(id_iso <> -1, 2, If(id_circuito <> -1, 3, 0)))
        Dim individuales As Boolean = If(modo = 1, contenedor.es_Unidades, modo = 3 AndAlso contenedor.es_Circuitos)
        Return Await Task.Run(Function() GenerarWeldingBook(modo, id_unidad, id_iso, id_circuito, es_solo_campo, es_solvirel, contenedor, contenedor.Sufijo_Union, individuales))
    End Function

    ''' <summary>
    ''' Lanza la generación del welding book
    ''' (Ensayos.EstadoGeneracionWeldingBook.GenerarExcelWeldingBook) con los datos dados.
    ''' </summary>
    Friend Function GenerarWeldingBook(modo As Integer, id_unidad As Integer, id_iso As Integer, id_circuito As Integer, solo_campo As Boolean, solvirel As Boolean, contenedor As ContenedorDeListas, sufijo As String, individuales As Boolean) As Boolean
        Dim tarea As New Ensayos.EstadoGeneracionWeldingBook(Nothing) With {
            .funciones = Me, .modo = modo, .id_unidad = id_unidad, .id_iso = id_iso, .id_circuito = id_circuito,
            .solvirel = solvirel, .contenedor = contenedor, .solo_campo = solo_campo, .sufijo = If(sufijo, ""), .individuales = individuales,
            .formulario = contenedor.formulario}
        Return tarea.GenerarExcelWeldingBook()
    End Function

End Class
