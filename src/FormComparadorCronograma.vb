Public Class FormComparadorCronograma
    ''' <summary>
    ''' Pairs of a run name and its DataSet. Order matters: differences are taken between
    ''' neighbours, and the first entry supplies the table list and the schedule periods. Names
    ''' become column headers, so two equal names make adding the result columns throw a
    ''' DuplicateNameException.
    ''' </summary>
    Private _lista As List(Of KeyValuePair(Of String, DataSet))

    ' Nombre de columna para una métrica de una ejecución
    Private Function NombreColumnaMetrica(ejecucion As String, metrica As String) As String
        ' The grid formatting below looks for "distintos", "(conteo)", "(suma)" and the "Dif "
        ' prefix in these names, so changing the wording changes the formatting. Metrics not
        ' listed here get no number format.
        Select Case metrica
            Case "id_tramo" : Return $"{ejecucion} | tramos distintos"
            Case "id_isometrico" : Return $"{ejecucion} | isometricos distintos"
            Case "total_soportes" : Return $"{ejecucion} | soportes (conteo)"
            Case "total_pulg" : Return $"{ejecucion} | pulgadas (suma)"
            Case "kg" : Return $"{ejecucion} | kg (suma)"
            Case Else : Return $"{ejecucion} | {metrica}"
        End Select
    End Function

    ' Nombre de columna para la diferencia entre ejecución A y B
    Private Function NombreColumnaDiferencia(ejecucionA As String, ejecucionB As String, metrica As String) As String
        Select Case metrica
            Case "id_tramo" : Return $"Dif {ejecucionA}->{ejecucionB} | tramos distintos"
            Case "id_isometrico" : Return $"Dif {ejecucionA}->{ejecucionB} | isometricos distintos"
            Case "total_soportes" : Return $"Dif {ejecucionA}->{ejecucionB} | soportes (conteo)"
            Case "total_pulg" : Return $"Dif {ejecucionA}->{ejecucionB} | pulgadas (suma)"
            Case "kg" : Return $"Dif {ejecucionA}->{ejecucionB} | kg (suma)"
            Case Else : Return $"Dif {ejecucionA}->{ejecucionB} | {metrica}"
        End Select
    End Function

    ''' <summary>
    ''' The list must hold at least one run, since the load handler reads its first entry.
    ''' </summary>
    Public Sub New(lista As List(Of KeyValuePair(Of String, DataSet)))
        InitializeComponent()
        _lista = lista
    End Sub

    Private Sub FrmComparador_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Table names come only from the first run.
        lblInfo.Text = $"Comparando {_lista.Count} ejecuciones"
        ' Llenar combo de tablas
        For Each tabla As DataTable In _lista(0).Value.Tables
            cb_tablas.Items.Add(tabla.TableName)
        Next
    End Sub
    Private _cargandoFiltros As Boolean = False

    Private Sub cb_tablas_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cb_tablas.SelectedIndexChanged
        ' Cargar fechas e isométricos disponibles en la tabla seleccionada
        CargarFiltrosTablaSeleccionada()
        ConstruirComparativaTablaSeleccionada()
    End Sub

    Private Sub cb_fecha_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cb_fecha.SelectedIndexChanged
        If _cargandoFiltros Then Exit Sub
        ConstruirComparativaTablaSeleccionada()
    End Sub

    Private Sub cb_cod_isometrico_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cb_cod_isometrico.SelectedIndexChanged
        If _cargandoFiltros Then Exit Sub
        ConstruirComparativaTablaSeleccionada()
    End Sub

    Private Sub CargarFiltrosTablaSeleccionada()
        If cb_tablas.SelectedItem Is Nothing Then Exit Sub
        Dim tablaSeleccionada As String = cb_tablas.SelectedItem.ToString()
        ' The flag stops the date and isometric handlers from rebuilding while their items are
        ' cleared and reset to index 0. The table handler then builds the grid once after this
        ' returns.
        _cargandoFiltros = True
        cb_fecha.Items.Clear()
        cb_cod_isometrico.Items.Clear()
        cb_fecha.Items.Add("(Todas)")
        cb_cod_isometrico.Items.Add("(Todos)")
        ' Case-insensitive sets, so values that differ only in case appear once.
        Dim fechasUnicas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim isometricosUnicos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Recolectar valores únicos de fecha y cod_isometrico desde todas las ejecuciones
        ' que contengan la tabla seleccionada.
        For Each item In _lista
            If Not item.Value.Tables.Contains(tablaSeleccionada) Then Continue For
            Dim tabla As DataTable = item.Value.Tables(tablaSeleccionada)
            Dim tieneFecha As Boolean = tabla.Columns.Contains("fecha")
            ' Prefers cod_isometrico and falls back to codi_isometrico; an empty name means the
            ' table offers no isometric values.
            Dim colIso As String = If(tabla.Columns.Contains("cod_isometrico"), "cod_isometrico", If(tabla.Columns.Contains("codi_isometrico"), "codi_isometrico", ""))
            For Each row As DataRow In tabla.Rows
                If tieneFecha AndAlso Not row.IsNull("fecha") Then
                    Dim fechaStr As String
                    If TypeOf row("fecha") Is DateTime Then
                        Dim f As DateTime = CDate(row("fecha"))
                        fechaStr = f.ToString("yyyy-MM-dd")
                    Else
                        fechaStr = row("fecha").ToString()
                    End If
                    If Not String.IsNullOrWhiteSpace(fechaStr) Then fechasUnicas.Add(fechaStr)
                End If
                If colIso <> "" AndAlso Not row.IsNull(colIso) Then
                    Dim isoStr As String = row(colIso).ToString().Trim()
                    If isoStr <> "" Then isometricosUnicos.Add(isoStr)
                End If
            Next
        Next
        ' The yyyy-MM-dd form sorts chronologically as text; values from non-DateTime columns sort
        ' by their raw text.
        For Each f As String In fechasUnicas.OrderBy(Function(x) x)
            cb_fecha.Items.Add(f)
        Next
        For Each iso As String In isometricosUnicos.OrderBy(Function(x) x)
            cb_cod_isometrico.Items.Add(iso)
        Next
        cb_fecha.SelectedIndex = 0
        cb_cod_isometrico.SelectedIndex = 0
        _cargandoFiltros = False
    End Sub

    ''' <summary>
    ''' Builds one row per composite grouping key, holding each run's metrics and the differences
    ''' between consecutive runs. The table is rebuilt from scratch on every table or filter change.
    ''' </summary>
    Private Sub ConstruirComparativaTablaSeleccionada()
        If cb_tablas.SelectedItem Is Nothing Then Exit Sub
        Dim tablaSeleccionada As String = cb_tablas.SelectedItem.ToString()
        ' Columnas que sirven para agrupar los tramos (ej. cod_unidad, cod_zona_solvirel, etc.).
        Dim agrupacionPosibles As String() = {"cod_unidad", "cod_zona_solvirel", "cod_elevacion_solvirel", "codi_isometrico"}
        ' Columnas que se pueden comparar numéricamente.
        Dim metricasPosibles As String() = {"id_tramo", "id_isometrico", "total_pulg", "total_soportes", "kg"}
        ' Valores elegidos en los combos de filtro.
        Dim fechaFiltro As String = If(cb_fecha.SelectedItem Is Nothing, "(Todas)", cb_fecha.SelectedItem.ToString())
        Dim isoFiltro As String = If(cb_cod_isometrico.SelectedItem Is Nothing, "(Todos)", cb_cod_isometrico.SelectedItem.ToString())
        ' Only the first run must contain the table. Later runs without it are skipped and show 0
        ' for every metric.
        If _lista.Count = 0 OrElse Not _lista(0).Value.Tables.Contains(tablaSeleccionada) Then
            dtg_comparador.DataSource = Nothing
            Exit Sub
        End If
        ' Recopilar las columnas disponibles en todas las ejecuciones para esa tabla.
        Dim columnasTablaTodasEjecuciones As New HashSet(Of String)(
            _lista(0).Value.Tables(tablaSeleccionada).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName),
            StringComparer.OrdinalIgnoreCase)
        For i As Integer = 1 To _lista.Count - 1
            If _lista(i).Value.Tables.Contains(tablaSeleccionada) Then
                For Each c As DataColumn In _lista(i).Value.Tables(tablaSeleccionada).Columns
                    columnasTablaTodasEjecuciones.Add(c.ColumnName)
                Next
            End If
        Next
        ' Definir las columnas de agrupación y métricas que existen en la tabla.
        Dim columnasAgrupacion As List(Of String) = agrupacionPosibles.Where(Function(c) columnasTablaTodasEjecuciones.Contains(c)).ToList()
        Dim columnasMetricas As New List(Of String)
        For Each m As String In metricasPosibles
            If columnasTablaTodasEjecuciones.Contains(m) Then columnasMetricas.Add(m)
        Next
        If columnasAgrupacion.Count = 0 Then
            MsgBox("La tabla seleccionada no contiene ninguno de los campos de agrupación requeridos.", MsgBoxStyle.Exclamation)
            dtg_comparador.DataSource = Nothing
            Exit Sub
        End If
        ' Crear tabla de resultados con: columnas agrupación, métricas por ejecución y diferencias entre ejecuciones.
        Dim dtComparador As New DataTable("Comparación")
        ' Columnas de agrupación
        For Each colGrp In columnasAgrupacion
            dtComparador.Columns.Add(colGrp)
        Next
        ' Columnas de métricas por ejecución
        For Each item In _lista
            For Each colM In columnasMetricas
                Dim nombreCol = NombreColumnaMetrica(item.Key, colM)
                dtComparador.Columns.Add(nombreCol, GetType(Decimal))
            Next
        Next
        ' Columnas de diferencias entre ejecuciones consecutivas
        If _lista.Count > 1 Then
            For i As Integer = 0 To _lista.Count - 2
                For Each colM In columnasMetricas
                    Dim colDif = NombreColumnaDiferencia(_lista(i).Key, _lista(i + 1).Key, colM)
                    dtComparador.Columns.Add(colDif, GetType(Decimal))
                Next
            Next
        End If
        ' Construir acumulación por ejecución para cada métrica.
        Dim todasLasClaves As New HashSet(Of String)()
        Dim metricasPorEjecucion As New Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, Decimal)))()
        For Each item In _lista
            If item.Value.Tables.Contains(tablaSeleccionada) Then
                Dim tabla As DataTable = item.Value.Tables(tablaSeleccionada)
                Dim diccMetricos As New Dictionary(Of String, Dictionary(Of String, Decimal))()
                Dim idsTramos As New Dictionary(Of String, HashSet(Of String))() ' Conjunto de IDs únicos de tramos por tramo.
                Dim idsIso As New Dictionary(Of String, HashSet(Of String))() ' Conjunto de isométricos únicos por tramo.
                Dim idsTraSop As New Dictionary(Of String, HashSet(Of String))() ' Conjunto de soportes únicos por tramo.
                Dim pulgPorTramos As New Dictionary(Of String, Dictionary(Of String, Decimal))() ' diccionario que almacena las pulgadas por cada tramo. clave el ID Tramo
                Dim kgSopPorTramos As New Dictionary(Of String, Dictionary(Of String, Decimal))() ' diccionario que almacena los kgs por cada tramo. clave el ID Tramo
                Dim colIso As String = If(tabla.Columns.Contains("cod_isometrico"), "cod_isometrico", If(tabla.Columns.Contains("codi_isometrico"), "codi_isometrico", ""))
                ' Recorrer las filas de la tabla aplicando los filtros de fecha e isométrico.
                For Each row As DataRow In tabla.Rows
                    ' Filtrar por fecha si procede.
                    If fechaFiltro <> "(Todas)" Then
                        ' With a date filter active, rows are excluded when the table has no fecha
                        ' column or the fecha is null.
                        If Not tabla.Columns.Contains("fecha") OrElse row.IsNull("fecha") Then Continue For
                        Dim fechaStr As String
                        ' The date must be formatted exactly as when the filter combo was filled,
                        ' or a selected date never matches. Values that are not DateTime are
                        ' compared by their ToString text.
                        If TypeOf row("fecha") Is DateTime Then
                            Dim f As DateTime = CDate(row("fecha"))
                            fechaStr = f.ToString("yyyy-MM-dd")
                        Else
                            fechaStr = row("fecha").ToString()
                        End If
                        If Not String.Equals(fechaStr, fechaFiltro, StringComparison.OrdinalIgnoreCase) Then Continue For
                    End If
                    ' Filtrar por isométrico si procede.
                    If isoFiltro <> "(Todos)" Then
                        ' A table with neither isometric column yields an empty value here, so
                        ' choosing a specific isometric excludes all of its rows.
                        Dim valIso As String = If(colIso <> "" AndAlso Not row.IsNull(colIso), row(colIso).ToString().Trim(), "")
                        If Not String.Equals(valIso, isoFiltro, StringComparison.OrdinalIgnoreCase) Then Continue For
                    End If
                    ' Construir la clave de agrupación compuesta a partir de las columnas de agrupación.
                    Dim valoresGrupo As New List(Of String)
                    For Each colGrp In columnasAgrupacion
                        If row.IsNull(colGrp) Then
                            valoresGrupo.Add("")
                        Else
                            valoresGrupo.Add(row(colGrp).ToString())
                        End If
                    Next
                    Dim claveCompuesta As String = String.Join("||", valoresGrupo)
                    ' claveCompuesta almacena por ejemplo para una ejecución: 0||RATAG8MT||EX - Ej. de la clave para un tramo
                    todasLasClaves.Add(claveCompuesta)
                    ' Every metric starts at 0 for a new key, so a key with no usable values shows
                    ' 0 rather than an empty cell.
                    If Not diccMetricos.ContainsKey(claveCompuesta) Then
                        Dim nuevoDicc As New Dictionary(Of String, Decimal)
                        For Each colM In columnasMetricas
                            nuevoDicc(colM) = 0D
                        Next
                        diccMetricos(claveCompuesta) = nuevoDicc
                        idsTramos(claveCompuesta) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        idsIso(claveCompuesta) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        idsTraSop(claveCompuesta) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        pulgPorTramos(claveCompuesta) = New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
                        kgSopPorTramos(claveCompuesta) = New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
                    End If
                    ' Acumular diferentes métricas de forma especial (conteo único, suma, etc.).
                    For Each colM In columnasMetricas
                        Select Case colM
                            Case "id_tramo"
                                ' Continue For skips only this metric for this row, since the
                                ' innermost loop is the metric loop. The row's other metrics are
                                ' still accumulated.
                                If row.IsNull(colM) Then Continue For
                                idsTramos(claveCompuesta).Add(row(colM).ToString()) ' cuenta los id_tramos que son distintos
                                ' The count is reassigned from the set size rather than
                                ' incremented, so repeated ids count once, compared ignoring case.
                                diccMetricos(claveCompuesta)(colM) = idsTramos(claveCompuesta).Count
                            Case "id_isometrico"
                                If row.IsNull(colM) Then Continue For
                                idsIso(claveCompuesta).Add(row(colM).ToString()) ' cuenta los isometricos distintos 
                                diccMetricos(claveCompuesta)(colM) = idsIso(claveCompuesta).Count
                            Case "total_soportes"
                                If row.IsNull(colM) Then Continue For
                                ' With id_tramo present, this counts distinct id_tramo values
                                ' among rows whose total_soportes is not null; the total_soportes
                                ' value itself is never read. Without id_tramo, each such row adds
                                ' 1, and a later row with id_tramo overwrites that count with the
                                ' set size.
                                If tabla.Columns.Contains("id_tramo") AndAlso Not row.IsNull("id_tramo") Then
                                    idsTraSop(claveCompuesta).Add(row("id_tramo").ToString())
                                    diccMetricos(claveCompuesta)(colM) = idsTraSop(claveCompuesta).Count
                                    ' cuenta los soportes distintos mirando el id_tramo que es unico
                                    ' al ser cada  registro de la tabla un soporte total_soportes en este caso va a ser el total de tramos distintos
                                Else
                                    diccMetricos(claveCompuesta)(colM) = diccMetricos(claveCompuesta)(colM) + 1D ' si no existe id_tramo cuenta todos los registros distintos de soportes
                                ' como cada registro es un soporte esto supone que va a llevar el total de soportes
                                End If
                            Case "total_pulg"
                                If row.IsNull(colM) Then Continue For
                                If tabla.Columns.Contains("id_tramo") AndAlso Not row.IsNull("id_tramo") Then
                                    Dim idTram As String = row("id_tramo").ToString() ' Recupera el valor del ID del tramo
                                    ' This max-per-tramo map is keyed by claveCompuesta, the row's
                                    ' own grouping key, so the value written for claveCompuesta is
                                    ' the running total of the tramos seen under that key only.
                                    Dim idGrupoAct As String = claveCompuesta
                                    If Not pulgPorTramos.ContainsKey(idGrupoAct) Then
                                        pulgPorTramos(idGrupoAct) = New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
                                    End If
                                    Dim pulgAct As Decimal = Convert.ToDecimal(row(colM))
                                    If pulgPorTramos(idGrupoAct).ContainsKey(idTram) Then 'miramos si ya está el Tramo para acogerlo
                                        ' si ya está es que se repite el ID entonces miramos a ver cual es el mayor de las pulgadas totales del tramo directo de la tabla
                                        ' normalmente se repiten en pares y esto si pasa entonces cogemos el mayor que no suma
                                        pulgPorTramos(idGrupoAct)(idTram) = Math.Max(pulgPorTramos(idGrupoAct)(idTram), pulgAct)
                                    Else 'si está por primera vez lo añade que no tenemos el valor máximo todavía
                                        pulgPorTramos(idGrupoAct)(idTram) = pulgAct
                                    End If
                                    'acumulamos todos los valores del máximos de los Id's de Tramo en el diccionario
                                    'al estar explotada a isométrico la suma es por vínculo sector
                                    diccMetricos(claveCompuesta)(colM) = pulgPorTramos(idGrupoAct).Values.Sum()
                                Else
                                    ' Rows without id_tramo add their value directly. If one key
                                    ' mixes null and non-null id_tramo, the next row with id_tramo
                                    ' replaces these additions with the sum taken from the map.
                                    diccMetricos(claveCompuesta)(colM) = diccMetricos(claveCompuesta)(colM) + Convert.ToDecimal(row(colM))
                                End If
                            Case "kg"
                                If row.IsNull(colM) Then Continue For
                                'Si tenemos id_tramo facilmente sacamos los totales de kgs para este vínculo
                                If tabla.Columns.Contains("id_tramo") AndAlso Not row.IsNull("id_tramo") Then
                                    'buscamos el valor de los distintos tramos que existen y el valor para coger el máximo dentro de ese id tramo
                                    Dim idTram As String = row("id_tramo").ToString() ' Recupera el valor del ID del tramo
                                    'el grupo al que pertenece es la clave compuesta de la fila
                                    Dim idGrupoAct As String = claveCompuesta
                                    'luego creamos un objeto que va a ir con la tabla del dataSet por ejecución de los tramos
                                    ' y con el total de KGS que tenga, el tipo para poder hacer operaciones numéricas en .Net
                                    ' es decimal  
                                    If Not kgSopPorTramos.ContainsKey(idGrupoAct) Then
                                        kgSopPorTramos(idGrupoAct) = New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
                                    End If
                                    Dim kgAct As Decimal = Convert.ToDecimal(row(colM))
                                    If kgSopPorTramos(idGrupoAct).ContainsKey(idTram) Then 'miramos si ya está el Tramo para acogerlo
                                        ' si ya está es que se repite el ID entonces miramos a ver cual es el mayor de los kgs totales del tramo directo de la tabla
                                        ' normalmente se repiten en pares y esto si pasa entonces cogemos el mayor que no suma
                                        kgSopPorTramos(idGrupoAct)(idTram) = Math.Max(kgSopPorTramos(idGrupoAct)(idTram), kgAct)
                                    Else 'si está por primera vez lo añade que no tenemos el valor máximo todavía
                                        kgSopPorTramos(idGrupoAct)(idTram) = kgAct
                                    End If
                                    'acumulamos todos los valores del máximos de los Id's de Tramo en el diccionario
                                    'al estar explotada a isométrico la suma es por vínculo sector
                                    diccMetricos(claveCompuesta)(colM) = kgSopPorTramos(idGrupoAct).Values.Sum()
                                Else
                                    diccMetricos(claveCompuesta)(colM) = diccMetricos(claveCompuesta)(colM) + Convert.ToDecimal(row(colM))
                                End If
                            Case Else
                                If Not row.IsNull(colM) Then
                                    diccMetricos(claveCompuesta)(colM) = diccMetricos(claveCompuesta)(colM) + Convert.ToDecimal(row(colM))
                                End If
                        End Select
                    Next
                Next
                metricasPorEjecucion(item.Key) = diccMetricos
            End If
        Next
        ' EN ESTA PARTE DEL CODIGO COMPLETAMOS LA TABLA dtComparador CON LOS RESULTADOS OBTENIDOS

        ' Llenar el DataTable de comparación con una fila por cada clave combinada de agrupación.
        For Each claveCompuesta In todasLasClaves.OrderBy(Function(k) k)
            Dim row = dtComparador.NewRow()
            ' Splitting back relies on no grouping value containing "||"; such a value would shift
            ' later parts into the wrong columns. Parts follow the order of columnasAgrupacion,
            ' the same order used to build the key.
            Dim partes = claveCompuesta.Split(New String() {"||"}, StringSplitOptions.None)
            For i As Integer = 0 To columnasAgrupacion.Count - 1
                row(columnasAgrupacion(i)) = partes(i)
            Next
            ' Métricas por ejecución.
            For Each item In _lista
                For Each colM In columnasMetricas
                    Dim colName As String = NombreColumnaMetrica(item.Key, colM)
                    ' A key or run that produced no data shows 0, so a difference against it
                    ' equals the full value of the other run.
                    Dim valor As Decimal = 0D
                    If metricasPorEjecucion.ContainsKey(item.Key) AndAlso metricasPorEjecucion(item.Key).ContainsKey(claveCompuesta) AndAlso metricasPorEjecucion(item.Key)(claveCompuesta).ContainsKey(colM) Then
                        valor = metricasPorEjecucion(item.Key)(claveCompuesta)(colM)
                    End If
                    row(colName) = valor
                Next
            Next
            ' Diferencias entre ejecuciones consecutivas.
            If _lista.Count > 1 Then
                For i As Integer = 0 To _lista.Count - 2
                    Dim ejecA As String = _lista(i).Key
                    Dim ejecB As String = _lista(i + 1).Key
                    For Each colM In columnasMetricas
                        Dim colNameA As String = NombreColumnaMetrica(ejecA, colM)
                        Dim colNameB As String = NombreColumnaMetrica(ejecB, colM)
                        Dim colDiff As String = NombreColumnaDiferencia(ejecA, ejecB, colM)
                        ' The difference is the later run minus the earlier one. Example: 120
                        ' inches in one run and 135 in the next give 15; a drop gives a negative
                        ' number.
                        row(colDiff) = Convert.ToDecimal(row(colNameB)) - Convert.ToDecimal(row(colNameA))
                    Next
                Next
            End If
            dtComparador.Rows.Add(row)
        Next
        ' Ordenar el DataTable por las columnas de agrupación para garantizar el orden de tramos.
        If dtComparador.Rows.Count > 0 AndAlso columnasAgrupacion.Count > 0 Then
            Dim sortStr = String.Join(", ", columnasAgrupacion.Select(Function(c) $"[{c}] ASC"))
            dtComparador.DefaultView.Sort = sortStr
            ' ToTable copies the rows in sorted order, and the grid binds to the copy. Grouping
            ' columns are strings, so the sort is textual, e.g. "10" before "9".
            dtComparador = dtComparador.DefaultView.ToTable()
        End If
        dtg_comparador.DataSource = dtComparador
        ' Formatear visualmente columnas de conteo y suma, y colorear columnas diferencia.
        For Each col As DataGridViewColumn In dtg_comparador.Columns
            If col.Name.Contains("distintos") OrElse col.Name.Contains("(conteo)") Then
                col.DefaultCellStyle.Format = "N0"
                col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            ElseIf col.Name.Contains("(suma)") Then
                col.DefaultCellStyle.Format = "N2"
                col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
            If col.Name.StartsWith("Dif ") Then
                col.DefaultCellStyle.BackColor = Color.AliceBlue
            End If
            ' Ancho ajustado en cada columna y no en la rejilla: con el ajuste de la rejilla activo, Mono falla al cambiar el origen de datos.
            col.AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
        Next
    End Sub

    Private Sub btnCompararTotales_Click(sender As Object, e As EventArgs) Handles bt_comparar_totales.Click
        ' Crear DataTable resultado
        Dim dtResultado As New DataTable("Totales")
        dtResultado.Columns.Add("Ejecución")
        dtResultado.Columns.Add("Total Pulgadas")
        dtResultado.Columns.Add("Total KG Soportes")

        For Each item In _lista
            ' Every run must contain dt_ejecucion_spools and dt_ejecucion_soportes with non-null
            ' Decimal columns total_pulg and Kg_sop, because Field(Of Decimal) throws on DBNull.
            Dim ds As DataSet = item.Value

            ' Total Pulgadas
            Dim totalPulg As Decimal = ds.Tables("dt_ejecucion_spools").AsEnumerable().Sum(Function(r) r.Field(Of Decimal)("total_pulg"))

            ' Total KG Soportes
            Dim totalKg As Decimal = ds.Tables("dt_ejecucion_soportes").AsEnumerable().Sum(Function(r) r.Field(Of Decimal)("Kg_sop"))

            ' Añadir fila
            dtResultado.Rows.Add(item.Key, totalPulg, totalKg)
        Next

        dtg_comparador.DataSource = dtResultado
    End Sub

    Private Sub btnCompararFechas_Click(sender As Object, e As EventArgs) Handles bt_comparar_fechas.Click
        ' Crear DataTable resultado
        Dim dtResultado As New DataTable("Fechas")
        dtResultado.Columns.Add("Ejecución")
        dtResultado.Columns.Add("Fecha Fabricable Mínima")
        dtResultado.Columns.Add("Fecha Fabricable Máxima")

        For Each item In _lista
            ' Every run needs dt_liberacion_isometricos with a Date column fecha_fabricable; null
            ' dates are ignored.
            Dim ds As DataSet = item.Value

            ' La tabla contiene "fecha_fabricable"
            Dim fechas = ds.Tables("dt_liberacion_isometricos") _
                       .AsEnumerable() _
                       .Where(Function(r) Not IsDBNull(r("fecha_fabricable"))) _
                       .Select(Function(r) r.Field(Of Date)("fecha_fabricable"))

            ' A run without any date still gets a row, with both date cells empty.
            If fechas.Any() Then
                ' Añadir fila
                dtResultado.Rows.Add(item.Key, fechas.Min(), fechas.Max())
            Else
                ' Añadir fila
                dtResultado.Rows.Add(item.Key, Nothing, Nothing)
            End If
        Next

        dtg_comparador.DataSource = dtResultado
    End Sub

    Private Sub btnCompararCronograma_Click(sender As Object, e As EventArgs) Handles bt_comparar_cronograma.Click
        Dim dtCronograma As New DataTable("Cronograma")
        dtCronograma.Columns.Add("Periodo")

        ' Añadir columnas dinámicamente por cada ejecución
        For Each item In _lista
            dtCronograma.Columns.Add(item.Key)
        Next

        ' Tomamos base del cronograma de la primera ejecución
        Dim dtBase = _lista(0).Value.Tables("dt_cronograma_horizontal")
        ' The periods are the pulg_ columns of the first run, so columns present only in later
        ' runs are not listed.
        For Each col As DataColumn In dtBase.Columns
            If col.ColumnName.StartsWith("pulg_") Then
                Dim row = dtCronograma.NewRow()
                row("Periodo") = col.ColumnName
                For Each item In _lista
                    ' Every run must have dt_cronograma_horizontal with at least one row and each
                    ' of the first run's pulg_ columns. Only the first row is read.
                    row(item.Key) = item.Value.Tables("dt_cronograma_horizontal").Rows(0)(col.ColumnName)
                Next
                dtCronograma.Rows.Add(row)
            End If
        Next

        dtg_comparador.DataSource = dtCronograma
    End Sub
End Class
