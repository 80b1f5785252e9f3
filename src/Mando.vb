Imports System.Globalization

''' <summary>
''' Ayudantes de los mandos de consulta de Form_DodoMilenium que viven fuera del formulario.
''' </summary>
Public NotInheritable Class Mando

    ''' <summary>
    ''' Vista previa de la consulta 3 (pendientes de soldar) con memoria de selección. Cada manejador
    ''' crea una instancia nueva sobre las mismas tablas, el mismo conjunto de ids y la misma etiqueta,
    ''' así que el estado vive en esos objetos y no en la instancia.
    ''' </summary>
    Public NotInheritable Class PreviewConsultaPendientesSoldar
        Private Const ColSeleccion As String = "seleccionar"
        Private Const ColIdUnion As String = "id_union"
        Private Const ColIsometrico As String = "cod_isometrico"
        Private Const ColDiametro As String = "diametro"

        Private ReadOnly _owner As Form
        Private ReadOnly _titulo As String
        Private ReadOnly _datosPreview As DataTable
        Private ReadOnly _idsMemoria As HashSet(Of Integer)
        Private ReadOnly _lblTextoSeleccion As Label
        Private ReadOnly _btnGenerar As Button
        Private ReadOnly _btnReset As Button

        Public Sub New(owner As Form, titulo As String, datosPreview As DataTable, idsMemoria As HashSet(Of Integer), lblTextoSeleccion As Label,
                       Optional btnGenerar As Button = Nothing, Optional btnReset As Button = Nothing)
            _owner = owner
            _titulo = If(titulo, "")
            _datosPreview = datosPreview
            _idsMemoria = If(idsMemoria, New HashSet(Of Integer)())
            _lblTextoSeleccion = lblTextoSeleccion
            _btnGenerar = btnGenerar
            _btnReset = btnReset
        End Sub

        ''' <summary>
        ''' Muestra cuántas uniones hay en memoria (con sus pulgadas, sumando diametro de las filas de la
        ''' vista previa) y cuántas están marcadas en pantalla sin guardar todavía.
        ''' </summary>
        Public Sub ActualizarTextoSeleccion()
            If _lblTextoSeleccion Is Nothing OrElse _lblTextoSeleccion.IsDisposed Then Return

            Dim pulgadasMemoria As Decimal = 0D
            Dim marcadasSinGuardar As Integer = 0
            If _datosPreview IsNot Nothing AndAlso _datosPreview.Columns.Contains(ColIdUnion) Then
                Dim contadas As New HashSet(Of Integer)()
                For Each fila As DataRow In _datosPreview.Rows
                    If fila.RowState = DataRowState.Deleted Then Continue For
                    Dim idUnion = LeerIdUnion(fila)
                    If idUnion <= 0 Then Continue For
                    If _idsMemoria.Contains(idUnion) Then
                        ' Una unión repetida en la vista previa suma sus pulgadas una sola vez.
                        If contadas.Add(idUnion) Then pulgadasMemoria += LeerDecimal(fila, ColDiametro)
                    ElseIf EstaSeleccionada(fila) Then
                        marcadasSinGuardar += 1
                    End If
                Next
            End If

            _lblTextoSeleccion.Text = "En memoria: " & _idsMemoria.Count.ToString(CultureInfo.InvariantCulture) &
                                      " uniones (" & pulgadasMemoria.ToString("0.##", CultureInfo.InvariantCulture) & " pulg.)" &
                                      "  |  Marcadas sin guardar: " & marcadasSinGuardar.ToString(CultureInfo.InvariantCulture)
        End Sub

        ''' <summary>
        ''' La tabla de memoria manda: los ids se rehacen desde ella y la casilla de cada fila de la vista
        ''' previa queda marcada solo si su unión está en memoria.
        ''' </summary>
        Public Sub ActualizarPreviewPorMemoria(dgv As DataGridView, dv As DataView, datosMemoria As DataTable, idsMemoria As HashSet(Of Integer), lbl As Label)
            If idsMemoria IsNot Nothing AndAlso datosMemoria IsNot Nothing AndAlso datosMemoria.Columns.Contains(ColIdUnion) Then
                idsMemoria.Clear()
                For Each filaMemoria As DataRow In datosMemoria.Rows
                    If filaMemoria.RowState = DataRowState.Deleted Then Continue For
                    Dim idMemoria = LeerIdUnion(filaMemoria)
                    If idMemoria > 0 Then idsMemoria.Add(idMemoria)
                Next
            End If

            Dim tabla As DataTable = If(dv IsNot Nothing, dv.Table, _datosPreview)
            If tabla IsNot Nothing AndAlso tabla.Columns.Contains(ColSeleccion) AndAlso tabla.Columns.Contains(ColIdUnion) Then
                For Each fila As DataRow In tabla.Rows
                    If fila.RowState = DataRowState.Deleted Then Continue For
                    Dim enMemoria = idsMemoria IsNot Nothing AndAlso idsMemoria.Contains(LeerIdUnion(fila))
                    If EstaSeleccionada(fila) <> enMemoria Then fila(ColSeleccion) = enMemoria
                Next
            End If

            If dgv IsNot Nothing AndAlso Not dgv.IsDisposed Then dgv.Refresh()
            If lbl IsNot Nothing AndAlso Not Object.ReferenceEquals(lbl, _lblTextoSeleccion) Then
                Dim otra As New PreviewConsultaPendientesSoldar(_owner, _titulo, _datosPreview, idsMemoria, lbl)
                otra.ActualizarTextoSeleccion()
            Else
                ActualizarTextoSeleccion()
            End If
        End Sub

        ''' <summary>
        ''' "Todos" o un texto vacío quitan el filtro; cualquier otro texto deja las filas cuyo
        ''' cod_isometrico lo contiene. La bandera queda en True mientras cambia el filtro, para que el
        ''' CellValueChanged del grid no guarde nada durante el repintado.
        ''' </summary>
        Public Sub AplicarFiltroIsometrico(dv As DataView, filtroIsometrico As String, ByRef actualizandoFiltro As Boolean)
            If dv Is Nothing Then Return
            actualizandoFiltro = True
            Try
                Dim filtro = If(filtroIsometrico, "").Trim()
                If filtro.Length = 0 OrElse String.Equals(filtro, "Todos", StringComparison.OrdinalIgnoreCase) OrElse
                   dv.Table Is Nothing OrElse Not dv.Table.Columns.Contains(ColIsometrico) Then
                    dv.RowFilter = ""
                Else
                    dv.RowFilter = "[" & ColIsometrico & "] LIKE '%" & Funciones.EscaparComodinesLike(filtro.Replace("'", "''")) & "%'"
                End If
            Finally
                actualizandoFiltro = False
            End Try
            ActualizarTextoSeleccion()
        End Sub

        ''' <summary>
        ''' Confirma la edición pendiente de la fila del grid en la tabla de la vista previa y lleva la
        ''' misma marca a las demás filas de la misma unión, si la consulta la repite.
        ''' </summary>
        Public Sub SincronizarFilaEnDesglose(dv As DataView, indiceFila As Integer)
            If dv Is Nothing OrElse indiceFila < 0 OrElse indiceFila >= dv.Count Then Return
            Dim vistaFila As DataRowView = dv(indiceFila)
            If vistaFila.IsEdit Then vistaFila.EndEdit()

            Dim fila As DataRow = vistaFila.Row
            If fila Is Nothing OrElse Not fila.Table.Columns.Contains(ColSeleccion) OrElse Not fila.Table.Columns.Contains(ColIdUnion) Then Return
            Dim idUnion = LeerIdUnion(fila)
            If idUnion <= 0 Then Return

            Dim marcada = EstaSeleccionada(fila)
            For Each otra As DataRow In fila.Table.Rows
                If Object.ReferenceEquals(otra, fila) OrElse otra.RowState = DataRowState.Deleted Then Continue For
                If LeerIdUnion(otra) = idUnion AndAlso EstaSeleccionada(otra) <> marcada Then otra(ColSeleccion) = marcada
            Next
        End Sub

        ''' <summary>
        ''' Pasa a memoria el estado de las filas visibles del grid: las marcadas entran (una vez por
        ''' unión) y las desmarcadas salen. Las filas ocultas por el filtro conservan su estado en memoria.
        ''' Con reemplazar la memoria se vacía antes.
        ''' </summary>
        Public Sub GuardarEstadoGridEnMemoria(dv As DataView, datosMemoria As DataTable, idsMemoria As HashSet(Of Integer), reemplazar As Boolean)
            If dv Is Nothing OrElse datosMemoria Is Nothing OrElse idsMemoria Is Nothing Then Return
            If dv.Table Is Nothing OrElse Not dv.Table.Columns.Contains(ColIdUnion) OrElse Not dv.Table.Columns.Contains(ColSeleccion) Then Return

            EstadoBotones(False)
            Try
                If reemplazar Then
                    datosMemoria.Clear()
                    idsMemoria.Clear()
                End If

                Dim sinIdentificador As Integer = 0
                For Each vistaFila As DataRowView In dv
                    Dim fila As DataRow = vistaFila.Row
                    Dim marcada = EstaSeleccionada(vistaFila)
                    Dim idUnion = LeerIdUnion(fila)
                    If idUnion <= 0 Then
                        If marcada Then sinIdentificador += 1
                        Continue For
                    End If

                    If marcada AndAlso Not idsMemoria.Contains(idUnion) Then
                        If vistaFila.IsEdit Then vistaFila.EndEdit()
                        datosMemoria.ImportRow(fila)
                        idsMemoria.Add(idUnion)
                    ElseIf Not marcada AndAlso idsMemoria.Contains(idUnion) Then
                        For i As Integer = datosMemoria.Rows.Count - 1 To 0 Step -1
                            If LeerIdUnion(datosMemoria.Rows(i)) = idUnion Then datosMemoria.Rows.RemoveAt(i)
                        Next
                        idsMemoria.Remove(idUnion)
                    End If
                Next

                If sinIdentificador > 0 Then
                    MessageBox.Show(_owner,
                                    sinIdentificador.ToString(CultureInfo.InvariantCulture) & " fila(s) marcadas no tienen id_union y no se guardan en memoria.",
                                    _titulo, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Finally
                EstadoBotones(True)
            End Try

            ActualizarTextoSeleccion()
        End Sub

        ''' <summary>Evita un segundo clic en Generar/Reset mientras se guarda la memoria.</summary>
        Private Sub EstadoBotones(habilitados As Boolean)
            If _btnGenerar IsNot Nothing AndAlso Not _btnGenerar.IsDisposed Then _btnGenerar.Enabled = habilitados
            If _btnReset IsNot Nothing AndAlso Not _btnReset.IsDisposed Then _btnReset.Enabled = habilitados
        End Sub

        Private Shared Function EstaSeleccionada(fila As DataRow) As Boolean
            If fila Is Nothing OrElse Not fila.Table.Columns.Contains(ColSeleccion) OrElse fila.IsNull(ColSeleccion) Then Return False
            Return Convert.ToBoolean(fila(ColSeleccion), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Lee la casilla a través de la vista, que devuelve el valor propuesto si la fila se está editando.</summary>
        Private Shared Function EstaSeleccionada(vistaFila As DataRowView) As Boolean
            Dim valor = vistaFila(ColSeleccion)
            If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return False
            Return Convert.ToBoolean(valor, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function LeerIdUnion(fila As DataRow) As Integer
            If fila Is Nothing OrElse Not fila.Table.Columns.Contains(ColIdUnion) OrElse fila.IsNull(ColIdUnion) Then Return 0
            Dim idUnion As Integer
            If Integer.TryParse(Convert.ToString(fila(ColIdUnion), CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, idUnion) Then Return idUnion
            Return 0
        End Function

        ''' <summary>Mismo criterio que los totales de pulgadas del formulario: invariante, coma como punto y cultura actual.</summary>
        Private Shared Function LeerDecimal(fila As DataRow, columna As String) As Decimal
            If fila Is Nothing OrElse Not fila.Table.Columns.Contains(columna) OrElse fila.IsNull(columna) Then Return 0D
            Dim texto = Convert.ToString(fila(columna), CultureInfo.InvariantCulture).Trim()
            Dim valor As Decimal
            If Decimal.TryParse(texto, NumberStyles.Any, CultureInfo.InvariantCulture, valor) Then Return valor
            If Decimal.TryParse(texto.Replace(","c, "."c), NumberStyles.Any, CultureInfo.InvariantCulture, valor) Then Return valor
            If Decimal.TryParse(texto, NumberStyles.Any, CultureInfo.CurrentCulture, valor) Then Return valor
            Return 0D
        End Function

    End Class

End Class
