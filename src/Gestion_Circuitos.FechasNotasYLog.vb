' Builds the SQL text and drives the screen parts of the Circuitos tab: the summary record, the
' stage dates, the notes grid and the action log. Ids are formatted in invariant culture and
' pasted into the queries, which run through Funciones. A date refresh clears all stage labels and
' buttons, fills them from the database, then marks a partial rearm and recounts each family, and
' that count feeds ActualizarResumenFechas. The circuit id stored by that refresh is what
' AbrirRearmeTrasFecha later reads and refreshes. Adding a note inserts one row per marked
' circuit, logs the action, and then reloads both the notes and the log.
Imports MySqlConnector
Partial Public Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

#Region "FICHA UNIFICADA"

    ''' <summary>
    ''' UNA lectura del circuito activo que alimenta TODA la pestaña
    ''' Circuitos.
    ''' </summary>
    Private Function SqlFichaUnificada(idCircuito As Integer) As String
        ' Invariant formatting keeps group separators out of the id, so it can be pasted into the
        ' SQL as a plain number.
        Dim id As String = idCircuito.ToString(Globalization.CultureInfo.InvariantCulture)

        ' The query starts from the circuit row and left-joins the test data, so a live circuit
        ' with no test record still yields one row with null test columns. A deleted or missing
        ' circuit yields no row. ORDER BY with LIMIT 1 keeps only the newest test record. The
        ' subqueries count blind discs, open faults (no closing date) and all faults, all of them
        ' not deleted. They also pick the stage code with the latest date, with ties going to the
        ' higher stage id, and the latest stage date.
        Return "SELECT p.id_circ_datos_prueba, p.id_prueba, " &
               "p.id_tipo_fluido_prueba_circuito, p.id_circ_categoria, " &
               "p.responsable_produccion, p.responsable_calidad, " &
               "p.presion_prueba, p.presion_prueba AS presion, " &
               "tp.nombre_prueba AS nom_prueba, " &
               "IFNULL(tp.abreviatura, tp.nombre_prueba) AS tipo_prueba, " &
               "tf.cod_tipo_fluido_prueba_circuito AS nom_fluido, " &
               "cg.categoria AS nom_categoria, " &
               "(SELECT COUNT(*) FROM DodoM_circuitos_ddcc dc " &
               " WHERE dc.id_circuito = " & id & " AND dc.f_eliminar IS NULL) AS discos_ciegos, " &
               "(SELECT COUNT(*) FROM DodoM_circuitos_faltas f " &
               " WHERE f.id_circuito = " & id & " AND f.f_eliminar IS NULL AND f.f_cierre IS NULL) AS faltas_abiertas, " &
               "(SELECT COUNT(*) FROM DodoM_circuitos_faltas f " &
               " WHERE f.id_circuito = " & id & " AND f.f_eliminar IS NULL) AS faltas_total, " &
               "(SELECT cf.cod_circ_fechas FROM DodoM_circuitos_fechas_datos fd " &
               " INNER JOIN DodoM_circuitos_fechas cf ON cf.id_circ_fechas = fd.id_circ_fechas AND cf.f_eliminar IS NULL " &
               " WHERE fd.id_circuito = " & id & " AND fd.f_eliminar IS NULL AND fd.f_etapa IS NOT NULL " &
               " ORDER BY fd.f_etapa DESC, fd.id_circ_fechas DESC LIMIT 1) AS ultima_etapa, " &
               "(SELECT MAX(fd.f_etapa) FROM DodoM_circuitos_fechas_datos fd " &
               " INNER JOIN DodoM_circuitos_fechas cf ON cf.id_circ_fechas = fd.id_circ_fechas AND cf.f_eliminar IS NULL " &
               " WHERE fd.id_circuito = " & id & " AND fd.f_eliminar IS NULL) AS ultima_fecha " &
               "FROM gstpr_wm_circuitos c " &
               "LEFT JOIN DodoM_circuitos_datos_pruebas p ON p.id_circuito = c.id_circuito AND p.f_eliminar IS NULL " &
               "LEFT JOIN gstpr_wm_circuitos_tipo_pruebas tp ON tp.id_prueba = p.id_prueba " &
               "LEFT JOIN DodoM_circuitos_tipo_fluido_prueba_circuito tf ON tf.id_tipo_fluido_prueba_circuito = p.id_tipo_fluido_prueba_circuito " &
               "LEFT JOIN DodoM_circuitos_categoria cg ON cg.id_circ_categoria = p.id_circ_categoria " &
               "WHERE c.f_eliminar IS NULL AND c.id_circuito = " & id & " " &
               "ORDER BY p.id_circ_datos_prueba DESC LIMIT 1"
    End Function

    ''' <summary>
    ''' Categoría y presión que el circuito hereda de las líneas de sus
    ''' uniones. Se pide APARTE porque la ficha muestra los datos MANUALES.
    ''' </summary>
    ''' <remarks>
    ''' Varias líneas con categorías distintas salen unidas por comas y
    ''' varias presiones unidas por " / ".
    ''' </remarks>
    Private Shared Function SqlLineasAgregadasCircuito(idCircuito As Integer, idAsunto As Integer) As String
        ' Only this id is formatted here; the union join is built from the asunto id.
        Dim id As String = idCircuito.ToString(Globalization.CultureInfo.InvariantCulture)
        ' The later joins read u.id_isometrico, so the union alias u comes from this fragment.
        Dim joinU As String = CircuitoSpoolAsignacion.SqlLeftJoinUnionesPorCircuito("c", idAsunto, "trm")

        ' There is no GROUP BY, so the aggregates always return one row, and both columns are NULL
        ' when no line matches. For example, lines with categories A, A and B give "A,B", and
        ' pressures 10 and 16 give "10 / 16".
        Return "SELECT GROUP_CONCAT(DISTINCT ct.categoria) AS cat_lineas, " &
               "GROUP_CONCAT(DISTINCT lp.presion SEPARATOR ' / ') AS pres_lineas " &
               "FROM gstpr_wm_circuitos c " &
               joinU & " " &
               "LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
               "LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi ON gi.id_isometrico = i.id_isometrico AND gi.f_eliminar IS NULL " &
               "LEFT JOIN gstpr_iso_linea l ON l.id_linea = gi.linea " &
               "LEFT JOIN gstpr_iso_linea_copy1 l1 ON l1.id_n_linea = l.id_n_linea " &
               "LEFT JOIN DodoM_lineaswm_datos_generales lg ON lg.id_linea = l1.id_linea " &
               "LEFT JOIN DodoM_lineaswm_datos_pruebas lp ON lp.id_linea = l1.id_linea " &
               "LEFT JOIN DodoM_circuitos_categoria ct ON ct.id_circ_categoria = lg.id_circ_categoria " &
               "WHERE c.f_eliminar IS NULL AND c.id_circuito = " & id
    End Function

    ''' <summary>
    ''' Marca sobre las etapas qué fechas ya están puestas.
    ''' </summary>
    Public Sub datos_circuitos_individuales_fechas(id_circuito As Integer)

        ' When no stage buttons exist, nothing is reset and _idCircuitoFechas keeps its previous
        ' value.
        If _botonEtapa.Count = 0 Then Exit Sub

        ' AbrirRearmeTrasFecha reads this id to query the circuit and to refresh it afterwards.
        _idCircuitoFechas = id_circuito

        ' Every label is cleared and every button set to pending first, so stages with no date in
        ' this circuit do not keep the previous circuit's values.
        For Each par In _fechaEtapa
            par.Value.Text = ""
        Next
        For Each b In _botonEtapa
            b.Value.BackColor = ColorEtapaPendiente
        Next

        ' Holds the ids of stages that have a date and also a label on screen.
        ' ActualizarAvanceFamilias counts its progress from this set.
        Dim fechadas As New HashSet(Of Integer)
        ' For a zero or negative id the query is skipped, so every stage stays pending and each
        ' family shows zero dated stages.
        If id_circuito > 0 Then
            Dim cn As New Funciones(_asunto, _auth_id, _id_cliente)
            ' Each stage gives one row with its latest date among non-deleted entries. MAX ignores
            ' NULL, so a stage whose dates are all null comes back NULL and is skipped below.
            Dim tFechas As DataTable = cn.Consulta_datatable_sin_aviso(
                "SELECT id_circ_fechas, MAX(f_etapa) AS f_etapa FROM DodoM_circuitos_fechas_datos " &
                "WHERE f_eliminar IS NULL AND id_circuito = " & id_circuito.ToString(Globalization.CultureInfo.InvariantCulture) & " " &
                "GROUP BY id_circ_fechas", 30)

            If tFechas IsNot Nothing Then
                For Each fila As DataRow In tFechas.Rows
                    If IsDBNull(fila("id_circ_fechas")) OrElse IsDBNull(fila("f_etapa")) Then Continue For
                    Dim id As Integer = Convert.ToInt32(fila("id_circ_fechas"), Globalization.CultureInfo.InvariantCulture)
                    Dim etiqueta As Label = Nothing
                    ' Stage ids from the database that have no label are ignored, so they are
                    ' neither marked nor counted.
                    If _fechaEtapa.TryGetValue(id, etiqueta) Then
                        etiqueta.Text = Convert.ToDateTime(fila("f_etapa")).ToString("dd-MM-yyyy")
                        Dim boton As Button = Nothing
                        If _botonEtapa.TryGetValue(id, boton) Then boton.BackColor = ColorEtapaHecha
                        fechadas.Add(id)
                    End If
                Next
            End If
        End If

        ' This must run after the labels are filled, because the rearm label is only marked when
        ' it already shows a date.
        MarcarRearmeParcial(id_circuito)
        ActualizarAvanceFamilias(fechadas)

    End Sub

    ''' <summary>
    ''' ¿La etapa es un rearme? Los detecta por su código del catálogo,
    ''' sin espacios ni guiones bajos.
    ''' </summary>
    Private Shared Function EsEtapaRearme(etapa As CircuitoFechasCatalogo.Etapa) As Boolean
        ' A missing stage is never treated as a rearm.
        If etapa Is Nothing Then Return False
        ' A null code counts as empty. The code is trimmed, upper-cased and stripped of spaces and
        ' underscores before the lookup, so "ab_c d" is looked up as "ABCD".
        Return CodigosRearme.Contains(If(etapa.Cod, "").Trim.ToUpperInvariant.Replace(" ", "").Replace("_", ""))
    End Function

    ''' <summary>
    ''' Con el botón izquierdo sobre una etapa abre su último dato de
    ''' fecha en la ventana de rearme para corregirlo y después refresca
    ''' las fechas del circuito.
    ''' </summary>
    Private Sub AbrirRearmeTrasFecha(sender As Object, e As MouseEventArgs)

        ' Only a left click reacts. The stage id is read from the button's AccessibleName.
        If e.Button <> MouseButtons.Left Then Exit Sub
        Dim btn As Button = TryCast(sender, Button)
        If btn Is Nothing Then Exit Sub

        Dim id As Integer = 0
        ' If AccessibleName does not parse as an integer, the click does nothing.
        If Not Integer.TryParse(btn.AccessibleName, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, id) Then Exit Sub
        ' A date refresh with a positive circuit id must already have run.
        If _idCircuitoFechas <= 0 Then Exit Sub

        Dim cn As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Fetches the newest entry of that stage for the circuit. When two entries share a date,
        ' the one with the higher entry id wins.
        Dim tDato As DataTable = cn.Consulta_datatable_sin_aviso(
            "SELECT id_circ_fechas_datos, f_etapa FROM DodoM_circuitos_fechas_datos " &
            "WHERE f_eliminar IS NULL AND id_circuito = " & _idCircuitoFechas.ToString(Globalization.CultureInfo.InvariantCulture) &
            " AND id_circ_fechas = " & id.ToString(Globalization.CultureInfo.InvariantCulture) & " " &
            "ORDER BY f_etapa DESC, id_circ_fechas_datos DESC LIMIT 1", 30)
        ' With no entry or a null date there is nothing to correct, so no dialog opens.
        If tDato Is Nothing OrElse tDato.Rows.Count = 0 OrElse IsDBNull(tDato.Rows(0)("f_etapa")) Then Exit Sub

        Dim idDato As Integer = Convert.ToInt32(tDato.Rows(0)("id_circ_fechas_datos"), Globalization.CultureInfo.InvariantCulture)
        Dim fecha As Date = Convert.ToDateTime(tDato.Rows(0)("f_etapa"))

        ' Using disposes the modal dialog once it closes. The refresh then runs whatever the
        ' dialog returned, so any change shows on the stage labels.
        Using rearmar As New CircuitoRearmeForm(_asunto, _auth_id, _idCircuitoFechas, idDato, fecha)
            rearmar.ShowDialog(Me)
        End Using
        datos_circuitos_individuales_fechas(_idCircuitoFechas)
    End Sub

    ''' <summary>
    ''' Si la etapa de rearme tiene fecha y quedan discos ciegos propios
    ''' sin rearmar, su etiqueta lo marca como rearmado parcial.
    ''' </summary>
    Private Sub MarcarRearmeParcial(id_circuito As Integer)

        ' Uses the same normalisation as EsEtapaRearme. If several stages match, the first one in
        ' _etapas is used.
        Dim eRearme As CircuitoFechasCatalogo.Etapa = _etapas.FirstOrDefault(
            Function(x) CodigosRearme.Contains(If(x.Cod, "").Trim.ToUpperInvariant.Replace(" ", "").Replace("_", "")))
        If eRearme Is Nothing Then Exit Sub

        Dim etiquetaRearme As Label = Nothing
        ' Nothing changes unless the rearm stage has a label that shows a date.
        If Not _fechaEtapa.TryGetValue(eRearme.Id, etiquetaRearme) OrElse
           String.IsNullOrWhiteSpace(etiquetaRearme.Text) Then Exit Sub

        ' Gets the count of the circuit's own blind discs that are not yet rearmed.
        Dim parcial As Integer = CircuitoRearmeForm.PropiosSinRearmar(_asunto, _auth_id, id_circuito)
        If parcial > 0 Then
            etiquetaRearme.ForeColor = Color.Firebrick
            etiquetaRearme.Font = New Font(etiquetaRearme.Font, FontStyle.Bold)
            ' The label was reset to the bare date at the start of the refresh, so the suffix is
            ' not added twice. For example, 3 pending discs give the date followed by " · rearmado
            ' parcial (3)".
            etiquetaRearme.Text &= " · rearmado parcial (" & parcial.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
            _ayudaCircuito.SetToolTip(etiquetaRearme,
                "Quedan " & parcial.ToString(Globalization.CultureInfo.InvariantCulture) &
                " discos ciegos propios sin rearmar. El circuito no se libera para imprimir.")
        Else
            ' ForeColor and font are not reset by the date refresh. This branch therefore undoes a
            ' red, bold label and the tooltip left by an earlier circuit.
            etiquetaRearme.ForeColor = ColorPieTexto
            etiquetaRearme.Font = New Font(etiquetaRearme.Font, FontStyle.Regular)
            _ayudaCircuito.SetToolTip(etiquetaRearme, "")
        End If
    End Sub

    ''' <summary>
    ''' El circuito no se puede imprimir mientras queden discos ciegos
    ''' propios sin rearmar.
    ''' </summary>
    Public Function PuedeImprimirCircuito(id_circuito As Integer, ByRef motivo As String) As Boolean
        ' The reason is cleared so callers get an empty string when printing is allowed.
        motivo = ""
        ' This is the same count MarcarRearmeParcial uses, but queried fresh, so it does not
        ' depend on what the labels show.
        Dim parcial As Integer = CircuitoRearmeForm.PropiosSinRearmar(_asunto, _auth_id, id_circuito)
        If parcial > 0 Then
            motivo = "Rearmado parcial: quedan " & parcial.ToString(Globalization.CultureInfo.InvariantCulture) &
                " discos ciegos propios sin rearmar."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Cuenta fechas puestas sobre totales por familia y lo pinta en la
    ''' cabecera de cada marco. Cuando el bloque está completo se tiñe con
    ''' el tono de familia completa.
    ''' </summary>
    Private Sub ActualizarAvanceFamilias(fechadas As HashSet(Of Integer))

        ' The dictionary is rebuilt on each call. Each entry is a two-item array: dated stages,
        ' then total stages.
        _avanceFamilia.Clear()
        For Each familia In CircuitoFechasCatalogo.Familias
            Dim delFamilia As List(Of CircuitoFechasCatalogo.Etapa) =
                _etapas.Where(Function(x) x.Familia = familia).ToList
            ' For example, a family with 4 stages of which 3 are dated stores {3, 4}. Its header
            ' reads "title · 3/4" in the normal tone; at 4/4 it gets the check mark and the
            ' complete tone.
            Dim puestas As Integer = delFamilia.Where(Function(x) fechadas.Contains(x.Id)).Count()
            _avanceFamilia(familia) = {puestas, delFamilia.Count}

            Dim marco As GroupBox = Nothing
            If Not _marcoFamilia.TryGetValue(familia, marco) Then Continue For
            ' A family with no stages is never complete, and its header shows only the title.
            Dim completa As Boolean = delFamilia.Count > 0 AndAlso puestas = delFamilia.Count
            Dim titulo As String = CircuitoFechasCatalogo.TituloFamilia(familia)
            marco.Text = If(delFamilia.Count = 0, titulo,
                titulo & " · " & puestas.ToString(Globalization.CultureInfo.InvariantCulture) & "/" &
                delFamilia.Count.ToString(Globalization.CultureInfo.InvariantCulture) &
                If(completa, "  ✓", ""))
            marco.BackColor = If(completa, TonoFamiliaCompleta(familia), TonoFamilia(familia))
        Next

        ' The summary receives the dictionary that was just filled.
        ActualizarResumenFechas(_avanceFamilia)

    End Sub

#End Region

    '---------------------------------------------------------
    ' MÓDULO NOTAS DEL CIRCUITO.
    ' Carga y graba las notas de la ficha operativa del circuito, con
    ' aplicación de ámbito visual (circuito, isométrico, unión o global).
    '---------------------------------------------------------

    Friend Sub CargarNotasCircuito()

        ' If the notes grid has not been built yet, nothing happens.
        If _dgvNotas Is Nothing Then Exit Sub

        Dim id_circuito As Integer = CircuitoActivoId()
        ' With no active circuit the grid is emptied instead of queried.
        If id_circuito <= 0 Then
            _dgvNotas.DataSource = Nothing
            Exit Sub
        End If

        Dim cn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tNotas As DataTable = cn.Consulta_datatable_sin_aviso(SqlNotas(id_circuito), 30)
        _dgvNotas.DataSource = tNotas
        ' id_nota stays in the data because ConcluirNotaSeleccionada reads it, but the column is
        ' hidden.
        If tNotas IsNot Nothing AndAlso _dgvNotas.Columns.Contains("id_nota") Then
            _dgvNotas.Columns("id_nota").Visible = False
        End If
        ' The grid skin is applied again after binding, because new columns arrive with the data.
        PorcentajeEndGridEstilo.AplicarPielGrid(_dgvNotas)

    End Sub

    Private Function SqlNotas(idCircuito As Integer) As String

        Dim c As String = idCircuito.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim q As String = _asunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim t As String = "DodoM_end_nota_operativa"
        Dim filtroAmbito As String

        ' Index 1 shows isometric notes on the circuit's isometrics. Index 2 shows union notes on
        ' its unions. Index 3 shows any note tied to the circuit, its isometrics or its unions,
        ' whatever its type. Any other index, including -1, shows circuit notes only.
        Select Case _cbAmbitoNotas.SelectedIndex
            Case 1
                filtroAmbito = "n.ambito_tipo = 'ISOMETRICO' AND n.cod_isometrico IN (" & SqlCodIsosCircuito(c) & ")"
            Case 2
                filtroAmbito = "n.ambito_tipo = 'UNION' AND n.id_union IN (" & SqlIdsUnionCircuito(c) & ")"
            Case 3
                filtroAmbito = "(n.id_circuito = " & c &
                               " OR n.cod_isometrico IN (" & SqlCodIsosCircuito(c) &
                               ") OR n.id_union IN (" & SqlIdsUnionCircuito(c) & "))"
            Case Else
                filtroAmbito = "n.ambito_tipo = 'CIRCUITO' AND n.id_circuito = " & c
        End Select

        ' Priority 1 shows as Alta, 3 as Baja and anything else as Media. Open notes sort before
        ' concluded ones, then by ascending priority, then newest first, up to 200 rows.
        Return "SELECT n.id_end_nota_operativa AS id_nota, " &
               "n.ambito_tipo AS ambito, n.texto, " &
               "CASE n.prioridad WHEN 1 THEN 'Alta' WHEN 3 THEN 'Baja' ELSE 'Media' END AS prioridad, " &
               "IF(n.f_concluir IS NULL, 'Abierta', 'Concluida') AS estado, " &
               "DATE_FORMAT(n.f_crear, '%d-%m-%Y') AS creada " &
               "FROM " & t & " n " &
               "WHERE n.f_eliminar IS NULL AND n.id_asunto = " & q &
               " AND " & filtroAmbito &
               " ORDER BY n.f_concluir IS NOT NULL, n.prioridad, n.f_crear DESC LIMIT 200"

    End Function
    ''' <summary>
    ''' Both IN lists share SqlDesdeUnionesCircuito, so isometrics and unions come from the same set
    ''' of unions.
    ''' </summary>
    Private Function SqlCodIsosCircuito(c As String) As String
        Return "SELECT DISTINCT i.cod_isometrico " &
               SqlDesdeUnionesCircuito(c)
    End Function

    Private Function SqlIdsUnionCircuito(c As String) As String
        Return "SELECT DISTINCT u.id_union " &
               SqlDesdeUnionesCircuito(c)
    End Function

    ''' <summary>
    ''' Keeps non-deleted unions whose isometric belongs to this asunto. The circuit filter uses the
    ''' same "trm" alias as the prefix join.
    ''' </summary>
    Private Function SqlDesdeUnionesCircuito(c As String) As String
        Return "FROM gstpr_wm_uniones u " &
               CircuitoSpoolAsignacion.SqlPrefijoTramoUnion(_asunto, "trm") &
               "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & _asunto.ToString(Globalization.CultureInfo.InvariantCulture) & " " &
               "WHERE u.f_eliminar IS NULL AND " &
               CircuitoSpoolAsignacion.SqlFiltroUnionPorCircuito(c, _asunto, "trm")
    End Function

    Private Sub AnadirNotaCircuito(sender As Object, e As EventArgs)

        ' The text is trimmed, so text made only of spaces is rejected.
        Dim tNota As String = _tbNotaNueva.Text.Trim
        If tNota = "" Then
            MsgBox("Escriba el texto de la nota.")
            Exit Sub
        End If

        ' The note goes to every marked circuit, not only the active one.
        Dim circuitos As List(Of String) = CircuitosMarcados()
        If circuitos.Count = 0 Then
            MsgBox("No hay circuitos seleccionados. Proceso cancelado")
            Exit Sub
        End If

        Dim cn As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Backslashes and single quotes are doubled so the text stays one MySQL string literal
        ' inside the INSERT.
        Dim texto As String = tNota.Replace("\", "\\").Replace("'", "''")
        ' Builds one value tuple per circuit, with priority 2 (shown as Media), the current time
        ' and _auth_id as creator. All of them go into a single INSERT.
        Dim valores As List(Of String) = circuitos.Select(
            Function(cod) "(" & _asunto.ToString(Globalization.CultureInfo.InvariantCulture) &
                          ", 'CIRCUITO', " & SqlEntero(cod) & ", " & SqlTexto(cod) &
                          ", '" & texto & "', 2, NOW(), '" & _auth_id & "')").ToList
        cn.ejecutar_update("INSERT INTO DodoM_end_nota_operativa (id_asunto, ambito_tipo, id_circuito, cod_circuito, texto, prioridad, f_crear, e_crear) VALUES " & String.Join(", ", valores))
        ' The log gets the trimmed text before escaping. The circuit codes are converted with
        ' CInt, so they must be numeric.
        CircuitoAccionLog.Registrar(cn, _auth_id, _asunto, circuitos.Select(Function(x) CInt(x)), "NOTA", "GESTION", "DodoM_end_nota_operativa", tNota)

        ' Both lists are reloaded so the new note and its log line appear at once.
        _tbNotaNueva.Clear()
        CargarNotasCircuito()
        CargarLogCircuito()

    End Sub

    Private Sub ConcluirNotaSeleccionada(sender As Object, e As EventArgs)

        ' A note must be selected and the id column must exist.
        If _dgvNotas.CurrentRow Is Nothing OrElse Not _dgvNotas.Columns.Contains("id_nota") Then
            MsgBox("Seleccione una nota.")
            Exit Sub
        End If

        Dim id = _dgvNotas.CurrentRow.Cells("id_nota").Value
        If id Is Nothing OrElse IsDBNull(id) Then
            Exit Sub
        End If

        ' A non-empty return is shown as a message. The grid is reloaded in either case.
        Dim errorConcluir As String = PorcentajeEndNotaOperativaConsultas.ConcluirNota(
            New Funciones(_asunto, _auth_id, _id_cliente), _auth_id, Convert.ToInt32(id, Globalization.CultureInfo.InvariantCulture))
        If errorConcluir <> "" Then MsgBox(errorConcluir)
        CargarNotasCircuito()

    End Sub


    '---------------------------------------------------------
    ' MÓDULO LOG DEL CIRCUITO.
    ' Muestra la bitácora de cualquier cosa que pase durante el proceso del
    ' circuito sin que se pierda entre mensajes o avisos.
    '---------------------------------------------------------

    Friend Sub CargarLogCircuito()

        ' If the log box has not been built yet, nothing happens.
        If _txtLog Is Nothing Then Exit Sub

        ' el log sigue a los circuitos marcados
        Dim ids As List(Of Integer) = CircuitosMarcados().Select(Function(x) CInt(x)).ToList
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        ' An empty id list is sent when nothing is marked, and the label then reports the whole
        ' asunto.
        Dim t As DataTable = CircuitoAccionLog.Cargar(fn, _asunto, ids)

        ' The box is cleared even when the load returns Nothing, and the label then shows 0
        ' movements.
        _txtLog.Clear()

        Dim lineas As Integer = 0
        If t IsNot Nothing Then
            lineas = t.Rows.Count
            ' la consulta viene del más reciente al más antiguo; se invierte
            ' para que el último quede abajo, donde se desplaza el panel.
            For Each r As DataRow In t.Rows.Cast(Of DataRow)().Reverse
                AnadirLineaLog(fn, r)
            Next
            ' The caret moves to the end and scrolls, so the newest line is visible.
            _txtLog.SelectionStart = _txtLog.TextLength
            _txtLog.ScrollToCaret()
        End If

        ' N0 adds the current culture's group separators, so 1234 shows as "1,234" under English
        ' settings.
        _lbLog.Text = If(ids.Count = 0,
            "Todo el asunto · " & lineas.ToString("N0") & " movimientos",
            ids.Count.ToString("N0") & " circuitos · " & lineas.ToString("N0") & " movimientos")

    End Sub

    ''' <summary>
    ''' Una línea en columnas, fecha · circuito · acción · detalle · quién.
    ''' </summary>
    Private Sub AnadirLineaLog(fn As Funciones, r As DataRow)

        Dim accion As String = fn.GetStr(r, "accion")
        Dim f As String = ""
        ' A null date leaves the first column blank, and the padding keeps the other columns in
        ' place.
        If Not IsDBNull(r("f_accion")) Then f = Convert.ToDateTime(r("f_accion")).ToString("dd-MM-yy HH:mm")

        Dim l As New Text.StringBuilder
        ' Columns are fixed width: date 15, circuit cut to 14 and padded to 15, action cut to 19
        ' and padded to 20. They only line up in a fixed-width font.
        l.Append(f.PadRight(15)).
          Append(Recortar(fn.GetStr(r, "cod_circuito"), 14).PadRight(15)).
          Append(Recortar(CircuitoAccionLog.EtiquetaAccion(accion), 19).PadRight(20)).
          Append(fn.GetStr(r, "detalle"))
        Dim empleado As String = fn.GetStr(r, "empleado")
        If empleado <> "" Then l.Append("  (").Append(Recortar(empleado, 28)).Append(")")

        ' The colour is set at the end before appending, so the new line takes it. It is then set
        ' back so later text uses the default colour.
        _txtLog.SelectionStart = _txtLog.TextLength
        _txtLog.SelectionColor = ColorLinea(accion)
        _txtLog.AppendText(l.ToString & Environment.NewLine)
        _txtLog.SelectionColor = _txtLog.ForeColor

    End Sub

    ''' <summary>
    ''' Lo distinto a lo normal salta a la vista: las faltas y las bajas
    ''' en un tono, las altas y fechas de etapa en otro, las revisiones y
    ''' dosieres en un tercero.
    ''' </summary>
    Private Shared Function ColorLinea(accion As String) As Color
        ' A null action counts as empty and gets the default dark grey. Upper-casing makes the
        ' match case-insensitive.
        Select Case If(accion, "").ToUpperInvariant
            Case "FALTA", "CIRCUITO_BAJA", "DDCC_BAJA", "FECHA_ETAPA_BAJA", "FALTA_BAJA"
                Return Color.Firebrick
            Case "FECHA_ETAPA", "CIRCUITO_ALTA"
                Return Color.FromArgb(30, 110, 60)
            Case "REVISION", "DOSIER"
                Return Color.DarkOrange
            Case Else
                Return Color.FromArgb(35, 35, 35)
        End Select
    End Function

    ''' <summary>
    ''' Null becomes empty. A 17-character text with a maximum of 14 keeps 13 characters plus the
    ''' ellipsis, 14 in total. maxLen must be at least 1.
    ''' </summary>
    Private Shared Function Recortar(v As String, maxLen As Integer) As String
        Dim s As String = If(v, "").Trim
        If s.Length <= maxLen Then Return s
        Return s.Substring(0, maxLen - 1) & "…"
    End Function


End Class
