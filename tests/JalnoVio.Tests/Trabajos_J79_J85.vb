' Runs xUnit tests against the circuit-management form Gestion_Circuitos, opened the way the rail
' opens it. Each test seeds its own rows under its own asunto id with the Circ helpers, then opens
' the form with Circ.Abrir and chooses a circuit with Circ.Elegir. It then calls private handlers
' through Circ.Llamar and reads private fields through Circ.Campo. Modal dialogs raised on the way
' are answered by Circ.ConDialogos, which returns their texts for assertions. The class forces
' es-ES for the lifetime of each test instance and restores the earlier culture on Dispose.
Imports System.Globalization
Imports System.Reflection

''' <summary>
''' Trabajos J79–J85: circuitos de prueba (Test Pack) en Gestion_Circuitos, abierto como lo abre
''' el rail (Funciones.abrir_gestion_circuitos), con filas propias en asuntos 924xxx.
''' </summary>
Public Class Trabajos_J79_J85
    Implements IDisposable

    ''' <summary>
    ''' Field initialisers run before the constructor body, so this captures the default culture in
    ''' force before the constructor overrides it. It is Nothing when no default was ever set, and
    ''' Dispose handles that case.
    ''' </summary>
    Private ReadOnly _culturaPrevia As CultureInfo = CultureInfo.DefaultThreadCurrentCulture

    ' El programa se usa en español (coma decimal, fechas dd/MM/yyyy).
    Public Sub New()
        ' Both the process-wide default for new threads and the current thread are set. xUnit
        ' builds one instance per test, so every test starts with comma decimals such as "15,5"
        ' and day-first dates such as "07/05/2026" parsed the Spanish way.
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.GetCultureInfo("es-ES")
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("es-ES")
    End Sub

    ''' <summary>
    ''' xUnit disposes the instance after each test, so the culture change never outlives one test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CultureInfo.DefaultThreadCurrentCulture = _culturaPrevia
        ' The saved default is usually Nothing, and Thread.CurrentCulture rejects Nothing. The
        ' current thread therefore falls back to the invariant culture rather than to the culture
        ' it had before.
        Threading.Thread.CurrentThread.CurrentCulture = If(_culturaPrevia, CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>
    ''' Covers the circuit sheet and the stage buttons. The test type and pressure are saved for two
    ''' marked circuits, a stage date is stored, and a rearm stamps only the own blind discs.
    ''' </summary>
    <Fact>
    Public Sub J79_Ficha_y_etapas_del_circuito()
        ' Each test uses a different asunto id, so the rows one test seeds and counts are not seen
        ' by another.
        Dim asunto As Integer = 924079
        ' Two circuits are created so that actions applied to the marked circuits write two rows,
        ' which is where the expected counts of 2 come from.
        Dim c1 = Circ.NuevoCircuito(asunto, "J79-A")
        Dim c2 = Circ.NuevoCircuito(asunto, "J79-B")
        ' The test type is inserted directly and its id is read back through RETURNING, because
        ' the selector is filled by hand with exactly this item further down.
        Dim idPrueba = Circ.Entero("INSERT INTO gstpr_wm_circuitos_tipo_pruebas (nombre_prueba, abreviatura) VALUES ('Hidráulica J79','H') RETURNING id_prueba")
        Dim etPrueba = Circ.Etapa(asunto, "PRUEBA_HIDRAULICA", "PRODUCCION", "Prueba")
        Dim etRearme = Circ.Etapa(asunto, "REARMADO", "ENTREGA", "Rearmado")
        ' Two blind discs on c1: TB1 PROPIO and TB2 COMPARTIDO. After marking the own discs in the
        ' rearm dialog, only TB1 should get f_rearmado, which the last two assertions check. The
        ' same @p0 feeds both rows.
        Bd.Ejecutar("INSERT INTO DodoM_circuitos_ciegas (num_ciega, id_circuito, titularidad, f_insertada) VALUES ('TB1', @p0, 'PROPIO', NOW()), ('TB2', @p0, 'COMPARTIDO', NOW())", c1)
        Using frm = Circ.Abrir(asunto)
            ' Elegir makes c1 the active circuit and waits for it to load. Marking c1 and c2
            ' afterwards is what widens the following saves to both circuits.
            Circ.Elegir(frm, c1)
            Dim sel = Circ.Campo(Of SelectorLista)(frm, "_selCircuitos")
            sel.Marcar(c1) : sel.Marcar(c2)
            ' Ficha: tipo de prueba y presión para los dos circuitos marcados.
            Dim selPrueba = Circ.Campo(Of SelectorLista)(frm, "_selPrueba")
            ' The selector is loaded with only the new test type, so SeleccionarPorId finds it
            ' whatever the form loaded by itself.
            selPrueba.Cargar(New List(Of SelectorLista.Item) From {New SelectorLista.Item(idPrueba, "Hidráulica J79")})
            selPrueba.SeleccionarPorId(idPrueba)
            ' The comma decimal relies on the es-ES culture set in the constructor. The final
            ' query compares presion_prueba with the same text '15,5'.
            Circ.Campo(Of TextBox)(frm, "_tbPresionPrueba").Text = "15,5"
            ' Handlers take the event shape (sender, EventArgs), and Llamar chooses the method by
            ' name and argument count, so two arguments are always passed even when the sender is
            ' Nothing.
            Dim avisos = Circ.ConDialogos(Sub() Circ.Llamar(frm, "GuardarFichaCircuito", Nothing, EventArgs.Empty))
            Assert.Contains("Proceso concluido correctamente", String.Join("|", avisos))
            ' Etapa: el botón guarda la fecha de la barra en los marcados.
            Circ.Campo(Of DateTimePicker)(frm, "dtp_fecha_circuitos").Value = New Date(2026, 3, 2)
            ' Stage buttons are named "bt_etapa_" followed by the id that Circ.Etapa returned, so
            ' the button is located by that id.
            Dim btPrueba = Circ.Boton(frm, "bt_etapa_" & etPrueba)
            ' A left click with a click count of one. In the rule test further down, a right click
            ' on the same handler clears the date instead of saving it.
            Circ.Llamar(frm, "guardar_fechas", btPrueba, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            ' Rearmado: guarda la fecha y abre el rearme de los discos ciegos (se marcan los propios).
            Dim btRearme = Circ.Boton(frm, "bt_etapa_" & etRearme)
            ' The rearm stage date is saved first, on the same marked circuits, before the rearm
            ' dialog is opened for it.
            Circ.Llamar(frm, "guardar_fechas", btRearme, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            ' The first modal dialog that is not a message box goes to the callback, which marks
            ' the own discs and saves. Any other dialog is accepted by ConDialogos.
            Circ.ConDialogos(Sub() Circ.Llamar(frm, "AbrirRearmeTrasFecha", btRearme, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)),
                             Sub(f As Form)
                                 ' Marking the own discs is what leaves the COMPARTIDO disc TB2
                                 ' without a rearm date.
                                 Circ.Llamar(f, "OnMarcarPropios", Nothing, EventArgs.Empty)
                                 Circ.Llamar(f, "OnGuardar", Nothing, EventArgs.Empty)
                             End Sub)
            ' The bar date of 2 March 2026 shows in the stage label as dd-MM-yyyy, that is
            ' "02-03-2026".
            Assert.Equal("02-03-2026", Circ.Campo(Of Dictionary(Of Integer, Label))(frm, "_fechaEtapa")(etPrueba).Text)
        End Using
        ' One live test-data row per marked circuit, each with the chosen type and the literal
        ' pressure text, gives 2.
        Assert.Equal(2L, CLng(Bd.Escalar("SELECT COUNT(*) FROM DodoM_circuitos_datos_pruebas WHERE f_eliminar IS NULL AND id_prueba = @p0 AND presion_prueba = '15,5' AND id_circuito IN (@p1,@p2)", idPrueba, c1, c2)))
        ' One stage-date row per marked circuit. f_etapa is compared with the ISO text of the bar
        ' date.
        Assert.Equal(2L, CLng(Bd.Escalar("SELECT COUNT(*) FROM DodoM_circuitos_fechas_datos WHERE f_eliminar IS NULL AND id_circ_fechas = @p0 AND f_etapa = '2026-03-02'", etPrueba)))
        ' The own disc TB1 takes the rearm stage date as f_rearmado. The value is formatted as
        ' yyyy-MM-dd so the result does not depend on the culture.
        Assert.Equal("2026-03-02", Convert.ToDateTime(Bd.Escalar("SELECT f_rearmado FROM DodoM_circuitos_ciegas WHERE id_circuito = @p0 AND num_ciega = 'TB1'", c1)).ToString("yyyy-MM-dd"))
        ' The shared disc is left unrearmed, and the provider returns its NULL as DBNull.
        Assert.IsType(Of DBNull)(Bd.Escalar("SELECT f_rearmado FROM DodoM_circuitos_ciegas WHERE id_circuito = @p0 AND num_ciega = 'TB2'", c1))
    End Sub

    ''' <summary>
    ''' Covers assigning scope to a circuit: isometric, then spool, then joints cascade. Adding and
    ''' removing scope change only the joints involved, and the isometric summary card sets the grid
    ''' titles.
    ''' </summary>
    <Fact>
    Public Sub J80_Isometricos_y_spools_del_circuito()
        Dim asunto As Integer = 924080
        Dim c1 = Circ.NuevoCircuito(asunto, "J80")
        Dim iso = Circ.NuevoIsometrico(asunto, "J80-ISO-1")
        ' Two spools on one isometric. sp1 gets W1 and W2 and sp2 gets W3, which gives the totals
        ' of 2 asserted below.
        Dim sp1 = Circ.NuevoSpool(iso, "SP-1"), sp2 = Circ.NuevoSpool(iso, "SP-2")
        Dim u1 = Circ.NuevaUnion(iso, sp1, "W1"), u2 = Circ.NuevaUnion(iso, sp1, "W2"), u3 = Circ.NuevaUnion(iso, sp2, "W3")
        Using frm = Circ.Abrir(asunto)
            Circ.Elegir(frm, c1)
            ' Cascada: un isométrico marcado carga sus spools; un spool marcado, sus uniones.
            Circ.Campo(Of SelectorLista)(frm, "_selIsoAlcance").Marcar(iso)
            ' Marking the isometric has already filled the spool selector with its two spools.
            Dim selSpool = Circ.Campo(Of SelectorLista)(frm, "_selSpoolAlcance")
            Assert.Equal(2, selSpool.Total)
            selSpool.Marcar(sp1)
            ' Marking only sp1 loads W1 and W2 and leaves out W3, which hangs from sp2.
            Assert.Equal(2, Circ.Campo(Of SelectorLista)(frm, "_selUnionAlcance").Total)
            ' The marked scope is added to the active circuit c1. The checks after the form closes
            ' show that u1 and u2 got c1 while u3 stayed NULL, so the marked spool narrows the
            ' isometric.
            Circ.ConDialogos(Sub() Circ.Llamar(frm, "AlAnadirAlcance", Nothing, EventArgs.Empty))
            ' El isométrico pasa a la lista de isométricos del circuito.
            Assert.Equal(1, Circ.Campo(Of SelectorLista)(frm, "_selIsoCircuito").Total)
            ' La tarjeta «Isométricos» lleva la rejilla al resumen por isométrico: títulos puestos y el id oculto.
            Circ.Llamar(frm, "TarjetaPulsada", Circ.Campo(Of Dictionary(Of String, Panel))(frm, "_tarjetas")("c_isometricos"), EventArgs.Empty)
            ' The grid is searched recursively inside the group box. Single fails if there is no
            ' grid with that name or more than one.
            Dim dgvIsos = CType(Circ.Campo(Of GroupBox)(frm, "gb_datos_circuitos").Controls.Find("dtg_datos_circuito", True).Single(), DataGridView)
            ' The card sets readable column titles on the per-isometric summary.
            Assert.Equal("Isométrico", dgvIsos.Columns("isometrico").HeaderText)
            ' The id column stays in the grid, hidden, so rows keep their key without showing it.
            Assert.False(dgvIsos.Columns("id_isometrico").Visible)
        End Using
        ' Both joints of sp1 now point to c1.
        Assert.Equal(2L, CLng(Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_uniones WHERE id_circuito = @p0 AND id_union IN (@p1,@p2)", c1, u1, u2)))
        ' The joint of the unmarked spool was not assigned and reads back as DBNull.
        Assert.IsType(Of DBNull)(Bd.Escalar("SELECT id_circuito FROM gstpr_wm_uniones WHERE id_union = @p0", u3))
        ' «Quitar» con J80 activo el isométrico partido entre dos circuitos: W3 sigue en el otro.
        Dim c2 = Circ.NuevoCircuito(asunto, "J80-B")
        ' W3 is moved to a second circuit so the isometric is split between c1 and c2 before the
        ' removal.
        Bd.Ejecutar("UPDATE gstpr_wm_uniones SET id_circuito = @p0 WHERE id_union = @p1", c2, u3)
        ' The form is opened afresh so that it loads the split state from the database.
        Using frm = Circ.Abrir(asunto)
            Circ.Elegir(frm, c1)
            Circ.Campo(Of SelectorLista)(frm, "_selIsoAlcance").Marcar(iso)
            ' With only the isometric marked, removal is expected to clear the isometric's joints
            ' from the active circuit c1 and leave W3 on c2, as the two counts show.
            Circ.ConDialogos(Sub() Circ.Llamar(frm, "AlQuitarAlcance", Nothing, EventArgs.Empty))
        End Using
        ' No joint is left on c1 once its joints are removed.
        Assert.Equal(0L, CLng(Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_uniones WHERE id_circuito = @p0", c1)))
        ' The joint that belongs to the other circuit keeps its assignment.
        Assert.Equal(1L, CLng(Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_uniones WHERE id_circuito = @p0", c2)))
    End Sub

    ''' <summary>
    ''' Covers faults: one fault is added per origin, the tab and card counters are checked, one
    ''' fault is closed, and the punch list for the asunto is printed to Excel and PDF.
    ''' </summary>
    <Fact>
    Public Sub J81_Faltas_y_punch_list()
        Dim asunto As Integer = 924081
        Dim c1 = Circ.NuevoCircuito(asunto, "J81")
        ' A PUNCHLIST delivery format for this asunto with four columns. A later rule test expects
        ' printing to refuse when no such format exists.
        Circ.Formato(asunto, "PUNCHLIST", "circuito", "tipo", "descripcion", "estado")
        ' The expected output path is a fixed folder, the prefix PunchList_ASUNTO_TODAS_ and
        ' today's date in invariant yyyy-MM-dd. The extension is added for each file.
        Dim ruta = IO.Path.Combine("C:\Solvirel_dodom\Control_Calidad\Listas_Faltas\", "PunchList_ASUNTO_TODAS_" & Date.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        For Each ext In {".xlsx", ".pdf"}
            ' Files from an earlier run are removed so the final checks only pass on files written
            ' now. File.Delete does not throw when the file is absent.
            IO.File.Delete(ruta & ext)
        Next
        Using frm = Circ.Abrir(asunto)
            Circ.Elegir(frm, c1)
            ' Alta de dos faltas (CLIENTE y SOLVIREL) con la fecha de la barra.
            Circ.Campo(Of DateTimePicker)(frm, "dtp_fecha_circuitos").Value = New Date(2026, 4, 6)
            ' The handler tells the origin from the button passed as sender, so each pass stores
            ' one fault with a different origin and a description that names its button.
            For Each origen In {"bt_cliente", "bt_solvirel"}
                Circ.Campo(Of TextBox)(frm, "_tbDescripcionFalta").Text = "Falta J81 " & origen
                ' The fault takes the bar date set just above, 6 April 2026, which the final query
                ' matches as '2026-04-06'.
                Circ.ConDialogos(Sub() Circ.Llamar(frm, "guardar_faltas", Circ.Boton(frm, origen), EventArgs.Empty))
            Next
            ' La pestaña y la tarjeta de faltas abiertas cuentan ya las dos.
            Dim kpis = Circ.Campo(Of Dictionary(Of String, Label))(frm, "_kpis")
            ' The tab title carries the number of faults, here 2.
            Assert.Equal("Faltas (2)", Circ.Campo(Of TabPage)(frm, "tp_faltas").Text)
            ' The card reads open faults out of total. It moves to "1 de 2" once one fault is
            ' corrected.
            Assert.Equal("2 de 2", kpis("c_faltas").Text)
            ' La falta del cliente, seleccionada en el resumen, queda corregida.
            Dim dgv = Circ.Campo(Of DataGridView)(frm, "_dgvFaltas")
            Assert.Equal(2, dgv.Rows.Count)
            ' The selection is cleared first so that only the chosen row is selected when the
            ' handler reads it.
            dgv.ClearSelection()
            ' The row is picked by its origen cell rather than its position, since the grid order
            ' is not fixed here.
            dgv.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("origen").Value) = "CLIENTE").Selected = True
            ' Passing bt_corregida as sender closes the selected fault. The final queries expect
            ' f_cierre set for CLIENTE and still NULL for the other origin.
            Circ.ConDialogos(Sub() Circ.Llamar(frm, "guardar_fechas_corregido_okcalidad", Circ.Boton(frm, "bt_corregida"), EventArgs.Empty))
            Assert.Equal("1 de 2", kpis("c_faltas").Text)
            ' Imprimir todas: punch list del asunto en Excel y PDF.
            Circ.Campo(Of RadioButton)(frm, "_rbImpFaltasTodas").Checked = True
            ' minAvisos of 1 keeps pumping until at least one notice has been seen, or two minutes
            ' have passed, so the notice that reports the result is captured.
            Dim avisos = Circ.ConDialogos(Sub() Circ.Llamar(frm, "imprimir_excel_lista_faltas", Circ.Boton(frm, "bt_imprimir"), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)), Nothing, 1)
            Assert.Contains("Punch list generado", String.Join("|", avisos))
        End Using
        ' Closing the fault stamps f_cierre and keeps f_falta at the bar date.
        Assert.Equal(1L, CLng(Bd.Escalar("SELECT COUNT(*) FROM DodoM_circuitos_faltas WHERE id_circuito = @p0 AND origen = 'CLIENTE' AND f_falta = '2026-04-06' AND f_cierre IS NOT NULL", c1)))
        ' The fault that was not selected stays open.
        Assert.Equal(1L, CLng(Bd.Escalar("SELECT COUNT(*) FROM DodoM_circuitos_faltas WHERE id_circuito = @p0 AND origen = 'SOLVIREL' AND f_cierre IS NULL", c1)))
        ' The Excel text contains the description of the still-open fault, read through the
        ' shared-string and sheet text of the workbook.
        Assert.Contains("Falta J81 bt_solvirel", Circ.TextoXlsx(ruta & ".xlsx"))
        ' The PDF only has to exist and be non-empty. FileInfo.Length throws if the file was not
        ' written.
        Assert.True(New IO.FileInfo(ruta & ".pdf").Length > 0)
    End Sub

    ''' <summary>
    ''' Covers blind discs. The DDCC tab proposes a code for a flanged joint and links the new disc,
    ''' the blind list form stores an inserted disc, and the rearm count and the traffic light count
    ''' an own disc with blank ownership.
    ''' </summary>
    <Fact>
    Public Sub J82_Discos_ciegos_y_DDCC()
        Dim asunto As Integer = 924082
        Dim c1 = Circ.NuevoCircuito(asunto, "J82")
        ' The isometric code includes the circuit id so it is unique across runs. The blind-list
        ' row below refers to the same text in its plan column.
        Dim iso = Circ.NuevoIsometrico(asunto, "J82-ISO-" & c1.ToString(CultureInfo.InvariantCulture))
        ' 0 is passed as the spool id, so this joint is not tied to any spool.
        Dim u1 = Circ.NuevaUnion(iso, 0, "B1")
        Bd.Ejecutar("UPDATE gstpr_wm_uniones SET id_circuito = @p0 WHERE id_union = @p1", c1, u1)
        ' Joint characteristics with tipo_union '10' and the isometric. The DDCC proposal made
        ' when the joint is chosen depends on this row.
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, tipo_union, id_isometrico) VALUES (@p0, '10', @p1)", u1, iso)
        Using frm = Circ.Abrir(asunto)
            Circ.Elegir(frm, c1)
            ' DDCC: elegir la unión (bridada, tipo 10) propone TB1; Añadir crea el disco y lo vincula.
            Circ.Pestana(frm, "tp_ddcc")
            ' Choosing the joint fills the proposed disc code without any button press.
            Circ.Campo(Of SelectorLista)(frm, "_selUnionesDdcc").SeleccionarPorId(u1)
            ' The proposed code is TB1 because this circuit has no DDCC disc yet.
            Assert.Equal("TB1", Circ.Campo(Of TextBox)(frm, "_tbCodDdcc").Text)
            Circ.ConDialogos(Sub() Circ.Llamar(frm, "AlAnadirDdcc", Nothing, EventArgs.Empty))
            ' After adding, the circuit's DDCC list holds exactly the new disc.
            Assert.Equal(1, Circ.Campo(Of SelectorLista)(frm, "_selDdccCircuito").Total)
            ' Blind list: "Capturar" de la pestaña del dosier abre la lista de ciegas del circuito.
            Circ.Pestana(frm, "tp_dosier_config")
            ' The handler returns while CircuitoCiegasForm is still open, so the form is taken
            ' from OpenForms rather than through ConDialogos. Single fails if none or several are
            ' open.
            Circ.Llamar(frm, "OnDosierCapturarBlind", Nothing, EventArgs.Empty)
            Dim ciegas = Application.OpenForms.OfType(Of CircuitoCiegasForm)().Single()
            Try
                ' OnAnadir appends a row. EndEdit commits any pending cell edit before the new
                ' last row is filled.
                Circ.Llamar(ciegas, "OnAnadir", Nothing, EventArgs.Empty)
                Dim grid = Circ.Campo(Of DataGridView)(ciegas, "grid")
                grid.EndEdit()
                Dim fila = grid.Rows(grid.Rows.Count - 1)
                ' The plan text equals the isometric code. After saving, the table stores the
                ' matching isometric id, as the check after the form closes shows.
                fila.Cells("colPlano").Value = "J82-ISO-" & c1.ToString(CultureInfo.InvariantCulture)
                ' The VB literal is 4 followed by one double quote, that is four inches.
                fila.Cells("colMedida").Value = "4"""
                ' Under es-ES this reads as 7 May 2026, which the query matches as f_insertada =
                ' '2026-05-07'.
                fila.Cells("colInsertada").Value = "07/05/2026"
                Dim avisos = Circ.ConDialogos(Sub() Circ.Llamar(ciegas, "OnGuardar", Nothing, EventArgs.Empty))
                Assert.Contains("Blind list guardada", String.Join("|", avisos))
            Finally
                ' Disposing in Finally keeps this modeless form out of OpenForms for later tests,
                ' even when an assertion fails.
                ciegas.Dispose()
            End Try
        End Using
        ' The DDCC header coded TB1 for c1 is joined through its data row to the joint chosen in
        ' the tab.
        Assert.Equal(u1, Circ.Entero("SELECT dd.id_union FROM DodoM_circuitos_ddcc d JOIN DodoM_circuitos_ddcc_datos dd ON dd.id_circ_ddcc = d.id_circ_ddcc WHERE d.id_circuito = @p0 AND d.cod_circ_ddcc = 'TB1'", c1))
        ' The saved blind list resolved the plan text to the isometric id and kept the insertion
        ' date.
        Assert.Equal(iso, Circ.Entero("SELECT id_isometrico FROM DodoM_circuitos_ciegas WHERE id_circuito = @p0 AND num_ciega = 'TB1' AND f_insertada = '2026-05-07'", c1))
        ' Un disco insertado sin rearmar y con la titularidad en blanco es propio: lo cuentan el rearme y el semáforo.
        Dim pendientes = CircuitoRearmeForm.PropiosSinRearmar(asunto, Auth, c1)
        ' The extra disc has empty titularidad and no rearm date. It is expected to count as own
        ' and pending.
        Bd.Ejecutar("INSERT INTO DodoM_circuitos_ciegas (num_ciega, id_circuito, titularidad, f_insertada) VALUES ('TB2', @p0, '', NOW())", c1)
        Assert.Equal(pendientes + 1, CircuitoRearmeForm.PropiosSinRearmar(asunto, Auth, c1))
        ' The traffic-light table must hold exactly one row for c1.
        Dim sem = CircuitoSemaforoConsultas.CargarSemaforo(asunto).Rows.Cast(Of DataRow)().Single(Function(r) CInt(r("id_circuito")) = c1)
        Assert.Equal(pendientes + 1, Convert.ToInt32(sem("Ciegas_pend")))
        ' A pending own disc is enough for the circuit verdict to be BLOCKED.
        Assert.Equal("BLOQUEADO", CStr(sem("Veredicto")))
    End Sub

    ''' <summary>
    ''' Covers notes, the dossier of marked circuits built without a template, uploading the signed
    ''' protocol, and the circuit log. It then checks that the protocol page follows its separator
    ''' in the dossier PDF.
    ''' </summary>
    <Fact>
    Public Sub J83_Documentos_notas_log_y_protocolo()
        Dim asunto As Integer = 924083
        Dim c1 = Circ.NuevoCircuito(asunto, "J83")
        ' A revision with ordinal 1, so the dossier name ends in "_rev1".
        Bd.Ejecutar("INSERT INTO DodoM_circuitos_revisiones (id_circuito, ordinal, motivo, f_crear) VALUES (@p0, 1, 'Emisión', NOW())", c1)
        ' Every dossier index of the asunto is soft-deleted, so the dossier is built the classic
        ' way with no index template.
        Bd.Ejecutar("UPDATE DodoM_doc_dosier_indice SET f_eliminar = NOW() WHERE id_asunto = @p0", asunto)
        ' The expected dossier name is built in SQL from the fixed prefix, the circuit's
        ' nomenclatura and the revision suffix.
        Dim nombre = CStr(Bd.Escalar("SELECT CONCAT('PM24_044-', nomenclatura, '_rev1') FROM gstpr_wm_circuitos WHERE id_circuito = @p0", c1))
        Dim idTipo = Circ.TipoFicheroCircuito()
        ' The file name includes the circuit id so each run writes its own file.
        Dim pdf = IO.Path.Combine(IO.Path.GetTempPath(), "j83_" & c1.ToString(CultureInfo.InvariantCulture) & ".pdf")
        ' A few bytes with a PDF header are enough for the upload. The final size check compares
        ' the stored byte count with this file's length.
        IO.File.WriteAllText(pdf, "%PDF-1.4 J83")
        ' La lista de faltas que el usuario guarda en la carpeta de circuitos (apartado 10 del dosier).
        Using faltas As New PdfSharp.Pdf.PdfDocument()
            ' PdfSharp writes a valid one-page document. Save overwrites a file already at that
            ' fixed path.
            faltas.AddPage()
            faltas.Save("C:\Solvirel_dodom\Control_Calidad\Circuitos\DI-A.01 r3 LISTA DE FALTAS.PDF")
        End Using
        Using frm = Circ.Abrir(asunto)
            Circ.Elegir(frm, c1)
            ' c1 is both the active circuit and the marked one, which the dossier of marked
            ' circuits needs.
            Circ.Campo(Of SelectorLista)(frm, "_selCircuitos").Marcar(c1)
            ' Nota del circuito, que aparece en la rejilla y se concluye.
            Circ.Campo(Of TextBox)(frm, "_tbNotaNueva").Text = "Nota J83"
            ' The note is added for the circuit and shown in the notes grid.
            Circ.ConDialogos(Sub() Circ.Llamar(frm, "AnadirNotaCircuito", Nothing, EventArgs.Empty))
            Dim dgvNotas = Circ.Campo(Of DataGridView)(frm, "_dgvNotas")
            ' One row, since the circuit was created in this run.
            Assert.Equal(1, dgvNotas.Rows.Count)
            ' The first visible cell is used because DataGridView refuses a hidden cell as
            ' CurrentCell. The concluding handler acts on the current row.
            dgvNotas.CurrentCell = dgvNotas.Rows(0).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
            Circ.ConDialogos(Sub() Circ.Llamar(frm, "ConcluirNotaSeleccionada", Nothing, EventArgs.Empty))
            ' Protocolo de prueba: ningún botón abre "Generar Documento"; el programa lo genera en el
            ' "Dosier de marcados" sin plantilla (dosier clásico) cuando no hay protocolo subido.
            Circ.Pestana(frm, "tp_dosier_config")
            ' hasta keeps pumping until some notice contains "guardado circuito", up to two
            ' minutes. PerformClick runs the button's real click handlers.
            Dim avisos = Circ.ConDialogos(Sub() Circ.Boton(frm, "bt_dosier_marcados").PerformClick(), Nothing, hasta:="guardado circuito")
            ' The notice names the dossier, which proves it was written under the expected name.
            Assert.Contains("guardado circuito " & nombre, String.Join("|", avisos))
            ' Documento: el tipo de fichero sube el protocolo firmado al gestor (SFTP).
            Dim bt As New Button With {.Tag = idTipo}
            ' A throwaway button carries the file-type id in Tag for the upload handler. The
            ' callback types the PDF path into the file dialog, and at least two notices are
            ' awaited.
            avisos = Circ.ConDialogos(Sub() Circ.Llamar(frm, "subir_documento_circuito", bt, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)),
                                      Sub(f As Form) Circ.ElegirFichero(f, pdf), 2)
            ' The upload notice confirms the file went to the document store.
            Assert.Contains("Documento subido", String.Join("|", avisos))
            ' Log del circuito: recoge la nota.
            Circ.Llamar(frm, "CargarLogCircuito")
            ' The log text includes the note added earlier.
            Assert.Contains("Nota J83", Circ.Campo(Of RichTextBox)(frm, "_txtLog").Text)
        End Using
        ' El protocolo del circuito va tras su separador (página 9 de la plantilla del dosier).
        Using dosier = UglyToad.PdfPig.PdfDocument.Open(IO.Path.Combine("C:\Solvirel_dodom\Control_Calidad\Circuitos\Dosieres\", nombre & ".pdf"))
            Dim paginas = dosier.GetPages().Select(Function(pg) pg.Text).ToList()
            ' The section page is the one whose text starts with the separator title, and the
            ' protocol is the page after it. If the title were missing, FindIndex would return -1
            ' and the first page would be read instead.
            Dim protocolo = paginas(paginas.FindIndex(Function(t) t.StartsWith("9. Protocolo de prueba", StringComparison.Ordinal)) + 1)
            Assert.Contains("PROTOCOLO", protocolo)
            ' The generated protocol names the circuit by its nomenclatura.
            Assert.Contains(CStr(Bd.Escalar("SELECT nomenclatura FROM gstpr_wm_circuitos WHERE id_circuito = @p0", c1)), protocolo)
        End Using
        ' The note was stored for the circuit and is now concluded.
        Assert.Equal(1L, CLng(Bd.Escalar("SELECT COUNT(*) FROM DodoM_end_nota_operativa WHERE id_circuito = @p0 AND texto = 'Nota J83' AND f_concluir IS NOT NULL", c1)))
        ' The live upload row for the circuit gives the id of the stored document.
        Dim idUpload = Circ.Entero("SELECT id_upload FROM wm_uploads_circuitos_protocolo_pruebas WHERE f_eliminar IS NULL AND id_circuito = @p0", c1)
        ' tam_bytes is compared as text with the local file length formatted invariantly.
        Assert.Equal(New IO.FileInfo(pdf).Length.ToString(CultureInfo.InvariantCulture), CStr(Bd.Escalar("SELECT tam_bytes FROM uploads WHERE id_upload = @p0", idUpload)))
    End Sub

    ''' <summary>
    ''' Covers a full dossier from an obra index with three generated sections and one uploaded
    ''' section. It then creates an obra override of a global banded xlsx template.
    ''' </summary>
    <Fact>
    Public Sub J84_Dosier_del_test_pack()
        Dim asunto As Integer = 924084
        Dim c1 = Circ.NuevoCircuito(asunto, "J84")
        Dim idTipo = Circ.TipoFicheroCircuito()
        ' Índice del dosier de la obra: blind list y punch list generadas, y un documento subido.
        Dim fn As New Funciones(asunto.ToString(CultureInfo.InvariantCulture), Auth, "0")
        ' Earlier indexes of the asunto are soft-deleted so the form picks up only the one
        ' inserted next.
        Bd.Ejecutar("UPDATE DodoM_doc_dosier_indice SET f_eliminar = NOW() WHERE id_asunto = @p0", asunto)
        ' The new index belongs to the asunto, not to a client.
        Dim idIndice = Circ.Entero("INSERT INTO DodoM_doc_dosier_indice (cod_dosier, nombre, id_asunto, f_crear) VALUES ('DOSSIER_CALIDAD','Dosier J84',@p0,NOW()) RETURNING id_dosier_indice", asunto)
        ' The sections are saved in order 1 to 4. GENERAR sections name the delivery format they
        ' print with, and the UPLOAD section names the file type, whose document is uploaded
        ' below.
        DocumentoDosierIndice.GuardarSeccion(fn, idIndice, New DocumentoDosierIndice.Seccion With {.Orden = 1, .Cod = "BLINDLIST", .Titulo = "Blind list", .Origen = "GENERAR", .CodFormato = "BLINDLIST", .Obligatorio = True}, 92401)
        DocumentoDosierIndice.GuardarSeccion(fn, idIndice, New DocumentoDosierIndice.Seccion With {.Orden = 2, .Cod = "PUNCHLIST", .Titulo = "Punch list", .Origen = "GENERAR", .CodFormato = "PUNCHLIST"}, 92401)
        DocumentoDosierIndice.GuardarSeccion(fn, idIndice, New DocumentoDosierIndice.Seccion With {.Orden = 3, .Cod = "PROTOCOLO", .Titulo = "Protocolo firmado", .Origen = "UPLOAD", .IdTipoFichero = idTipo}, 92401)
        DocumentoDosierIndice.GuardarSeccion(fn, idIndice, New DocumentoDosierIndice.Seccion With {.Orden = 4, .Cod = "LINELIST", .Titulo = "Line list", .Origen = "GENERAR", .CodFormato = "LINELIST"}, 92401)
        ' The LINELIST format uses the normalised line and fluid columns filled by the process
        ' line-list row below.
        Circ.Formato(asunto, "LINELIST", "linea_norm", "cod_fluido")
        ' Línea del circuito: isométrico con su línea y el line list de proceso importado.
        Dim iso = Circ.NuevoIsometrico(asunto, "J84-ISO-" & c1.ToString(CultureInfo.InvariantCulture))
        ' A joint is needed so the circuit reaches the isometric and, through it, the line.
        Dim u1 = Circ.NuevaUnion(iso, 0, "W1")
        Bd.Ejecutar("UPDATE gstpr_wm_uniones SET id_circuito = @p0 WHERE id_union = @p1", c1, u1)
        ' The line is tied to the isometric through its general characteristics and to the process
        ' line list through id_linea.
        Dim idLinea = Circ.Entero("INSERT INTO gstpr_iso_linea (linea, id_asunto) VALUES ('L-J84-001', @p0) RETURNING id_linea", asunto)
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_isometrico_generales (id_isometrico, linea) VALUES (@p0, @p1)", iso, idLinea)
        Bd.Ejecutar("INSERT INTO DodoM_linelist_proceso (id_linea, id_asunto, linea_norm, cod_fluido, unidad, num_linea) VALUES (@p0, @p1, 'P-J84-001', 'P', 'U1', 1)", idLinea, asunto)
        ' Formats for the other two generated sections, each with the columns it prints.
        Circ.Formato(asunto, "BLINDLIST", "num_ciega", "plano_linea")
        Circ.Formato(asunto, "PUNCHLIST", "tipo", "descripcion")
        ' One blind disc and one fault give the blind-list and punch-list sections rows to print.
        Bd.Ejecutar("INSERT INTO DodoM_circuitos_ciegas (num_ciega, id_circuito, titularidad, plano_linea) VALUES ('TB1', @p0, 'PROPIO', 'L-J84')", c1)
        Bd.Ejecutar("INSERT INTO DodoM_circuitos_faltas (id_circuito, tipo_falta, origen, descripcion, f_falta) VALUES (@p0, 'A', 'CLIENTE', 'Falta J84', NOW())", c1)
        ' A valid one-page PDF to upload as the protocol.
        Dim pdf = IO.Path.Combine(IO.Path.GetTempPath(), "j84.pdf")
        Using doc As New PdfSharp.Pdf.PdfDocument()
            doc.AddPage()
            doc.Save(pdf)
        End Using
        ' GestorDocumental takes the asunto, user, client and file type as text.
        Dim gestor As New GestorDocumental(asunto.ToString(CultureInfo.InvariantCulture), Auth, "0", idTipo.ToString(CultureInfo.InvariantCulture))
        ' The hashtable ties the upload to c1, which turns the UPLOAD section's state into "upload
        ' listo".
        gestor.subir_documento_archivo(pdf, New Hashtable From {{"id_circuito", c1}}, 1)
        Dim avisos As List(Of String)
        Using frm = Circ.Abrir(asunto)
            Circ.Elegir(frm, c1)
            Circ.Pestana(frm, "tp_dosier_config")
            ' El índice muestra las tres secciones y su estado.
            Dim secciones = Circ.Campo(Of DataTable)(frm, "_dtDosierSecciones")
            ' States come back in section order: three generable sections and one upload ready.
            Assert.Equal({"generable", "generable", "upload listo", "generable"}, secciones.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("estado"))).ToArray())
            ' At least two notices are awaited, since the run reports more than one message.
            avisos = Circ.ConDialogos(Sub() Circ.Llamar(frm, "OnDosierGenerarCompleto", Nothing, EventArgs.Empty), Nothing, 2)
        End Using
        Assert.Contains("COMPLETO generado", String.Join("|", avisos))
        ' The emission row records type COMPLETO and four sections. Its path points to the merged
        ' PDF.
        Dim ruta = CStr(Bd.Escalar("SELECT ruta_pdf FROM DodoM_circuitos_dossier_emision WHERE id_circuito = @p0 AND tipo = 'COMPLETO' AND n_secciones = 4", c1))
        ' Import mode opens the merged file for reading only.
        Using unido = PdfSharp.Pdf.IO.PdfReader.Open(ruta, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            ' At least one page per section.
            Assert.True(unido.PageCount >= 4)
        End Using
        ' Override de obra de una plantilla global con banda de datos: se copian la hoja, las filas y las columnas de la banda.
        Bd.Ejecutar("UPDATE DodoM_doc_plantilla_xlsx SET f_eliminar = NOW() WHERE cod_plantilla = 'BANDA_J84'")
        ' A global template: no id_asunto is inserted. Its data band runs on sheet Datos from row
        ' 5 to row 20, with overflow mode PAGINAR.
        Dim idBanda = Circ.Entero("INSERT INTO DodoM_doc_plantilla_xlsx (cod_plantilla, nombre, ruta_relativa, hoja_pdf, hoja_datos, fila_datos_inicio, fila_datos_fin, modo_desborde, f_crear) VALUES ('BANDA_J84','Banda','banda_j84.xlsx','Hoja1','Datos',5,20,'PAGINAR',NOW()) RETURNING id_doc_plantilla")
        ' One band column maps letter B to the data code NUM_CIEGA.
        Bd.Ejecutar("INSERT INTO DodoM_doc_plantilla_columna (id_doc_plantilla, orden, columna, cod_dato) VALUES (@p0, 1, 'B', 'NUM_CIEGA')", idBanda)
        ' CrearOverrideAsunto copies the global template under this asunto.
        Dim obra = DocumentoPlantillaXlsx.CrearOverrideAsunto(fn, "BANDA_J84", asunto, 0, 92401)
        ' The override is a new row, not the global one.
        Assert.NotEqual(idBanda, obra.Id)
        ' The band sheet and row limits are copied unchanged: "Datos|5|20".
        Assert.Equal("Datos|5|20", obra.HojaDatos & "|" & obra.FilaDatosInicio & "|" & obra.FilaDatosFin)
        ' The band columns are copied as letter:code pairs.
        Assert.Equal("B:NUM_CIEGA", String.Join(",", obra.Columnas.Select(Function(c) c.Letra & ":" & c.CodDato)))
    End Sub

    ''' <summary>
    ''' Covers the global KPIs, the per-circuit weld progress and the END card. Deleted circuits and
    ''' joints of a deleted isometric must not count.
    ''' </summary>
    <Fact>
    Public Sub J85_Resumen_global_de_test_packs()
        Dim asunto As Integer = 924085
        ' Everything of this asunto from earlier runs is soft-deleted so the totals only count
        ' rows made here. The table names come from this fixed list.
        For Each t In {"gstpr_wm_circuitos", "gstpr_wm_isometricos", "DodoM_circuitos_fechas"}
            Bd.Ejecutar("UPDATE " & t & " SET f_eliminar = NOW() WHERE id_asunto = @p0", asunto)
        Next
        Dim c1 = Circ.NuevoCircuito(asunto, "J85-A"), c2 = Circ.NuevoCircuito(asunto, "J85-B")
        ' c1: dos uniones soldables de producción (2" soldada, 4" sin soldar) y la etapa final con fecha.
        Dim tu = Circ.Entero("INSERT INTO gstpr_iso_tipo_union (tipo_union, cuenta_soldadas, cuenta_soportes) VALUES ('BW J85','1','0') RETURNING id_tipo_union")
        ' One isometric holds the production joints of c1 and the 8-inch joint of c3.
        Dim iso = Circ.NuevoIsometrico(asunto, "J85-ISO")
        ' Each pair is {diameter in inches, welded flag}: 2" welded and 4" not welded.
        For Each par In {({2.0, 1.0}), ({4.0, 0.0})}
            ' Formatted invariantly, 2.0 and 4.0 give the codes "W2" and "W4".
            Dim u = Circ.NuevaUnion(iso, 0, "W" & par(0).ToString(CultureInfo.InvariantCulture))
            ' A diameter row per joint, with code 'J85-2' or 'J85-4' and the centesimal value 2 or
            ' 4. The same @p0 fills both columns.
            Dim d = Circ.Entero("INSERT INTO gstpr_iso_diametros (diametro_pulgadas, diametro_centesimal) VALUES (CONCAT('J85-', @p0), @p0) RETURNING id_diametro", par(0))
            ' Only joints marked as production are expected to count as welds.
            Bd.Ejecutar("UPDATE gstpr_wm_uniones SET id_circuito = @p0, is_produccion = 1 WHERE id_union = @p1", c1, u)
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, tipo_union, diametro) VALUES (@p0, @p1, @p2)", u, tu, d)
            ' Only the 2" joint gets a weld date, so 2 of 6 inches count as welded.
            If par(1) > 0 Then Bd.Ejecutar("INSERT INTO gstpr_wm_datos_produccion_union (id_union, fecha_soldado) VALUES (@p0, NOW())", u)
            ' Each live joint of c1 needs END 1, which gives the END card its count of 2.
            Bd.Ejecutar("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, f_crear) VALUES (@p0, 1, NOW())", u)
        Next
        ' Un circuito eliminado con una unión de 8" soldada, y en c1 la unión X01 (con su END) de un isométrico eliminado: no cuentan.
        Dim c3 = Circ.NuevoCircuito(asunto, "J85-C")
        ' The 8" welded joint goes to c3, and c3 is soft-deleted afterwards, so the global inch
        ' totals must not include it.
        Dim u3 = Circ.NuevaUnion(iso, 0, "W8")
        Dim d8 = Circ.Entero("INSERT INTO gstpr_iso_diametros (diametro_pulgadas, diametro_centesimal) VALUES ('J85-8', 8) RETURNING id_diametro")
        Bd.Ejecutar("UPDATE gstpr_wm_uniones SET id_circuito = @p0, is_produccion = 1 WHERE id_union = @p1", c3, u3)
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, tipo_union, diametro) VALUES (@p0, @p1, @p2)", u3, tu, d8)
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_produccion_union (id_union, fecha_soldado) VALUES (@p0, NOW())", u3)
        Bd.Ejecutar("UPDATE gstpr_wm_circuitos SET f_eliminar = NOW() WHERE id_circuito = @p0", c3)
        Dim isoX = Circ.NuevoIsometrico(asunto, "J85-ISO-X")
        ' X01 hangs from an isometric that is soft-deleted below, so neither it nor its END should
        ' count for c1.
        Dim x01 = Circ.NuevaUnion(isoX, 0, "X01")
        Bd.Ejecutar("UPDATE gstpr_wm_uniones SET id_circuito = @p0 WHERE id_union = @p1", c1, x01)
        Bd.Ejecutar("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, f_crear) VALUES (@p0, 1, NOW())", x01)
        Bd.Ejecutar("UPDATE gstpr_wm_isometricos SET f_eliminar = NOW() WHERE id_isometrico = @p0", isoX)
        ' A final stage with a date makes c1 the one accepted circuit.
        Dim etFinal = Circ.Etapa(asunto, "ACEPTACION_CLIENTE", "CLIENTE", "Aceptación")
        Bd.Ejecutar("INSERT INTO DodoM_circuitos_fechas_datos (id_circuito, id_circ_fechas, f_etapa, f_crear) VALUES (@p0, @p1, NOW(), NOW())", c1, etFinal)
        ' c2: una falta abierta.
        Bd.Ejecutar("INSERT INTO DodoM_circuitos_faltas (id_circuito, tipo_falta, origen, descripcion, f_falta) VALUES (@p0, 'B', 'SOLVIREL', 'Falta J85', NOW())", c2)
        ' The form is opened without choosing a circuit, so the global cards show first.
        Using frm = Circ.Abrir(asunto)
            Dim kpis = Circ.Campo(Of Dictionary(Of String, Label))(frm, "_kpis")
            ' Worked totals: two live circuits, since c3 is deleted; one with open faults, c2; one
            ' accepted, c1. Inches total 2+4 = 6, welded 2 and pending 6−2 = 4, with the 8" joint
            ' left out.
            Assert.Equal({"2", "1", "1", "6", "2", "4"}, {"g_total", "g_faltas", "g_aceptados", "g_pulg_total", "g_pulg_sold", "g_pulg_pdte"}.Select(Function(k) kpis(k).Text).ToArray())
            ' Tarjetas de circuitos al abrir: avance de soldadura por circuito.
            Dim dgv = CType(Circ.Campo(Of GroupBox)(frm, "gb_datos_circuitos").Controls.Find("dtg_datos_circuito", True).Single(), DataGridView)
            Dim filaC1 = dgv.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CInt(r.Cells("id_circuito").Value) = c1)
            ' Progress is 2 of 6 inches, 33.3 %, shown with a comma decimal under es-ES as "33,3
            ' %".
            Assert.Equal("33,3 %", CStr(filaC1.Cells("avance").Value))
            ' Las tarjetas llevan sus títulos y no enseñan el id del circuito.
            Assert.Equal("Circuito", dgv.Columns("cod_circuito").HeaderText)
            ' The id column stays hidden but is still readable, which the row lookup above relies
            ' on.
            Assert.False(dgv.Columns("id_circuito").Visible)
            ' Tarjeta END del circuito: los dos END de sus uniones vivas.
            Circ.Elegir(frm, c1)
            ' Only W2 and W4 count toward END; X01 drops out with its deleted isometric.
            Assert.Equal("2", kpis("c_end_req").Text)
        End Using
    End Sub

    ' ── Reglas y caminos de error en los que se apoyan los trabajos ──

    <Fact>
    Public Sub Ficha_rechazos_nombre_revision_y_borrado_de_etapa()
        ' Covers the rejections of the circuit sheet, the rule that an alias must be unique,
        ' revision ordinals read from an InputBox, and deleting a stage date with a right click.
        Dim asunto As Integer = 924179
        Dim c1 = Circ.NuevoCircuito(asunto, "R79-A"), c2 = Circ.NuevoCircuito(asunto, "R79-B")
        ' c2 takes an alias first, so reusing it for c1 must be refused.
        Bd.Ejecutar("UPDATE gstpr_wm_circuitos SET alias = @p0 WHERE id_circuito = @p1", "ALIAS-" & c2.ToString(CultureInfo.InvariantCulture), c2)
        ' A stage of this asunto, used only for the click and right-click at the end.
        Dim etapa = Circ.Etapa(asunto, "LIMPIEZA", "CALIDAD", "Limpieza")
        Using frm = Circ.Abrir(asunto)
            ' The same save action is reused, so each assertion shows which precondition fails
            ' next.
            Dim guardar As Action = Sub() Circ.Llamar(frm, "GuardarFichaCircuito", Nothing, EventArgs.Empty)
            ' Nothing chosen yet, so the save stops at its first check.
            Assert.Contains("No hay circuitos seleccionados", String.Join("|", Circ.ConDialogos(guardar)))
            Circ.Elegir(frm, c1)
            ' With a circuit chosen but no field changed, there is nothing to write.
            Assert.Contains("No hay nada que guardar", String.Join("|", Circ.ConDialogos(guardar)))
            Circ.Campo(Of TextBox)(frm, "_tbPresionPrueba").Text = "diez"
            ' "diez" is not a number under any culture, so the pressure check refuses it.
            Assert.Contains("no es un numero valido", String.Join("|", Circ.ConDialogos(guardar)))
            ' El nombre Solvirel no puede repetir el de otro circuito del asunto.
            Dim tbAlias = Circ.Campo(Of TextBox)(frm, "_tbAlias")
            tbAlias.Text = "ALIAS-" & c2.ToString(CultureInfo.InvariantCulture)
            ' The alias already used by c2 is refused and named in the notice.
            Assert.Contains("ya lo lleva el circuito", String.Join("|", Circ.ConDialogos(Sub() Circ.Llamar(frm, "GuardarAliasCircuito", Nothing, EventArgs.Empty))))
            tbAlias.Text = "NUEVO-" & c1.ToString(CultureInfo.InvariantCulture)
            ' A new alias based on c1's own id is accepted and stored, as the first query after
            ' the form closes shows.
            Circ.ConDialogos(Sub() Circ.Llamar(frm, "GuardarAliasCircuito", Nothing, EventArgs.Empty))
            ' Revisiones: el motivo se pide con InputBox y el ordinal sigue al último.
            For Each motivo In {"Cambio de P&ID", "Nueva línea"}
                ' The motive is typed into the first TextBox of the InputBox by ConDialogos. The
                ' two revisions get ordinals 1 and 2, which the GROUP_CONCAT joins as
                ' "1:motive|2:motive".
                Circ.ConDialogos(Sub() Circ.Llamar(frm, "NuevaRevisionCircuito", Nothing, EventArgs.Empty), Nothing, 0, {motivo})
            Next
            ' Etapa: clic guarda la fecha, clic derecho la borra.
            Dim bt = Circ.Boton(frm, "bt_etapa_" & etapa)
            Circ.Llamar(frm, "guardar_fechas", bt, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            ' The right click on the same button deletes the date that the left click just saved.
            Circ.Llamar(frm, "guardar_fechas", bt, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
            ' The label is emptied once the date is gone.
            Assert.Equal("", Circ.Campo(Of Dictionary(Of Integer, Label))(frm, "_fechaEtapa")(etapa).Text)
        End Using
        Assert.Equal("NUEVO-" & c1.ToString(CultureInfo.InvariantCulture), CStr(Bd.Escalar("SELECT alias FROM gstpr_wm_circuitos WHERE id_circuito = @p0", c1)))
        Assert.Equal("1:Cambio de P&ID|2:Nueva línea", CStr(Bd.Escalar("SELECT GROUP_CONCAT(ordinal, ':', motivo ORDER BY ordinal SEPARATOR '|') FROM DodoM_circuitos_revisiones WHERE id_circuito = @p0", c1)))
        ' No live stage row remains for c1 after the deletion.
        Assert.Equal(0L, CLng(Bd.Escalar("SELECT COUNT(*) FROM DodoM_circuitos_fechas_datos WHERE f_eliminar IS NULL AND id_circuito = @p0", c1)))
    End Sub

    ''' <summary>
    ''' Covers the scope rejections and assignment by spool when another spool of the asunto already
    ''' belongs to a circuit.
    ''' </summary>
    <Fact>
    Public Sub Alcance_rechazos_y_asignacion_por_spool()
        Dim asunto As Integer = 924180
        Dim c1 = Circ.NuevoCircuito(asunto, "R80-A"), c2 = Circ.NuevoCircuito(asunto, "R80-B")
        Dim iso = Circ.NuevoIsometrico(asunto, "R80-ISO")
        Dim sp1 = Circ.NuevoSpool(iso, "SP-1"), sp2 = Circ.NuevoSpool(iso, "SP-2")
        Dim u1 = Circ.NuevaUnion(iso, sp1, "W1"), u2 = Circ.NuevaUnion(iso, sp2, "W2")
        ' Un spool del asunto ya en un circuito pone el asunto en modo SPOOL.
        Bd.Ejecutar("UPDATE gstpr_wm_tramos SET id_circuito = @p0 WHERE id_tramo = @p1", c2, sp2)
        ' The form is opened after sp2 is given to c2, so it loads the asunto already in SPOOL
        ' mode.
        Using frm = Circ.Abrir(asunto)
            Circ.Elegir(frm, c1)
            Dim anadir As Action = Sub() Circ.Llamar(frm, "AlAnadirAlcance", Nothing, EventArgs.Empty)
            ' Nothing marked, so the add is refused.
            Assert.Contains("Marque isométricos, spools o uniones", String.Join("|", Circ.ConDialogos(anadir)))
            Circ.Campo(Of SelectorLista)(frm, "_selIsoAlcance").Marcar(iso)
            Circ.Campo(Of SelectorLista)(frm, "_selSpoolAlcance").Marcar(sp1)
            Dim sel = Circ.Campo(Of SelectorLista)(frm, "_selCircuitos")
            sel.Marcar(c1) : sel.Marcar(c2)
            ' Scope may only go to one circuit, so marking two circuits is refused.
            Assert.Contains("Hay varios circuitos marcados", String.Join("|", Circ.ConDialogos(anadir)))
            sel.LimpiarMarcas()
            ' With the marks cleared, the add goes to the active circuit c1.
            Circ.ConDialogos(anadir)
        End Using
        ' The marked spool sp1 now belongs to c1.
        Assert.Equal(c1, Circ.Entero("SELECT id_circuito FROM gstpr_wm_tramos WHERE id_tramo = @p0", sp1))
        ' sp2 keeps its earlier circuit.
        Assert.Equal(c2, Circ.Entero("SELECT id_circuito FROM gstpr_wm_tramos WHERE id_tramo = @p0", sp2))
    End Sub

    ''' <summary>
    ''' Covers fault rejections, OK-quality, fault removal, and refusing the punch list when no
    ''' format exists.
    ''' </summary>
    <Fact>
    Public Sub Faltas_rechazos_ok_calidad_baja_y_punch_list_sin_formato()
        Dim asunto As Integer = 924181
        ' Every delivery format of the asunto is soft-deleted, so the punch-list print finds none.
        Bd.Ejecutar("UPDATE DodoM_doc_formato SET f_eliminar = NOW() WHERE id_asunto = @p0", asunto)
        Dim c1 = Circ.NuevoCircuito(asunto, "R81")
        Using frm = Circ.Abrir(asunto)
            Dim alta As Action = Sub() Circ.Llamar(frm, "guardar_faltas", Circ.Boton(frm, "bt_solvirel"), EventArgs.Empty)
            ' With no circuit chosen, adding is refused first.
            Assert.Contains("Seleccione un circuito", String.Join("|", Circ.ConDialogos(alta)))
            Circ.Elegir(frm, c1)
            ' With a circuit chosen but an empty description, adding is refused next.
            Assert.Contains("Escriba la descripción", String.Join("|", Circ.ConDialogos(alta)))
            For Each texto In {"Falta R81 uno", "Falta R81 dos"}
                Circ.Campo(Of TextBox)(frm, "_tbDescripcionFalta").Text = texto
                ' The two faults are told apart by description, which the selection helper below
                ' relies on.
                Circ.ConDialogos(alta)
            Next
            Dim dgv = Circ.Campo(Of DataGridView)(frm, "_dgvFaltas")
            ' Selects exactly one row by its description, clearing the others, since the handlers
            ' act on the selected rows.
            Dim elegir As Action(Of String) = Sub(texto)
                                                  dgv.ClearSelection()
                                                  dgv.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("descripcion").Value) = texto).Selected = True
                                              End Sub
            elegir("Falta R81 uno")
            ' bt_ok_calidad as sender stamps ok_calidad on the selected fault, which stays live.
            Circ.ConDialogos(Sub() Circ.Llamar(frm, "guardar_fechas_corregido_okcalidad", Circ.Boton(frm, "bt_ok_calidad"), EventArgs.Empty))
            elegir("Falta R81 dos")
            ' bt_menos as sender removes the selected fault. It is soft-deleted, as the last query
            ' shows.
            Circ.ConDialogos(Sub() Circ.Llamar(frm, "guardar_faltas", Circ.Boton(frm, "bt_menos"), EventArgs.Empty))
            ' The removed fault leaves the grid.
            Assert.Equal(1, dgv.Rows.Count)
            ' Sin formato PUNCHLIST del cliente no hay punch list; el aviso dice dónde darlo de alta.
            Dim avisos = Circ.ConDialogos(Sub() Circ.Llamar(frm, "imprimir_excel_lista_faltas", Circ.Boton(frm, "bt_imprimir"), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)), Nothing, 1)
            ' With no format, printing stops with this notice and writes no file.
            Assert.Contains("no tiene definido el formato de punch list", String.Join("|", avisos))
        End Using
        Assert.Equal(1L, CLng(Bd.Escalar("SELECT COUNT(*) FROM DodoM_circuitos_faltas WHERE id_circuito = @p0 AND descripcion = 'Falta R81 uno' AND ok_calidad IS NOT NULL AND f_eliminar IS NULL", c1)))
        Assert.Equal(1L, CLng(Bd.Escalar("SELECT COUNT(*) FROM DodoM_circuitos_faltas WHERE id_circuito = @p0 AND descripcion = 'Falta R81 dos' AND f_eliminar IS NOT NULL", c1)))
    End Sub

    ''' <summary>
    ''' Covers DDCC codes for repeated discs on the same joint, removing a disc, and the print check
    ''' that refuses a circuit with an own disc inserted but not rearmed.
    ''' </summary>
    <Fact>
    Public Sub Ddcc_ordinal_baja_y_rearme_parcial()
        Dim asunto As Integer = 924182
        Dim c1 = Circ.NuevoCircuito(asunto, "R82")
        Dim iso = Circ.NuevoIsometrico(asunto, "R82-ISO")
        Dim u1 = Circ.NuevaUnion(iso, 0, "B1")
        Bd.Ejecutar("UPDATE gstpr_wm_uniones SET id_circuito = @p0 WHERE id_union = @p1", c1, u1)
        ' Joint characteristics with tipo_union '13' make this joint eligible in the DDCC tab.
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, tipo_union) VALUES (@p0, '13')", u1)
        ' An own disc inserted but not rearmed makes the print check refuse the circuit.
        Bd.Ejecutar("INSERT INTO DodoM_circuitos_ciegas (num_ciega, id_circuito, titularidad, f_insertada) VALUES ('TB9', @p0, 'PROPIO', NOW())", c1)
        Using frm = Circ.Abrir(asunto)
            Circ.Elegir(frm, c1)
            Circ.Pestana(frm, "tp_ddcc")
            Dim selUniones = Circ.Campo(Of SelectorLista)(frm, "_selUnionesDdcc")
            Dim anadir As Action = Sub() Circ.Llamar(frm, "AlAnadirDdcc", Nothing, EventArgs.Empty)
            ' With no joint chosen the add is refused.
            Assert.Contains("Seleccione la union", String.Join("|", Circ.ConDialogos(anadir)))
            ' Cada disco nuevo de la misma unión toma el siguiente ordinal libre del prefijo.
            For i = 1 To 2
                ' The joint is chosen again before each add, and the two discs get TB1 and TB2, as
                ' the final query and the TB1 lookup show.
                selUniones.SeleccionarPorId(u1)
                Circ.ConDialogos(anadir)
            Next
            Dim selDdcc = Circ.Campo(Of SelectorLista)(frm, "_selDdccCircuito")
            ' The two discs show in the circuit's DDCC list.
            Assert.Equal(2, selDdcc.Total)
            ' TB1 is selected by its id, looked up by code.
            selDdcc.SeleccionarPorId(Circ.Entero("SELECT id_circ_ddcc FROM DodoM_circuitos_ddcc WHERE id_circuito = @p0 AND cod_circ_ddcc = 'TB1'", c1))
            Circ.ConDialogos(Sub() Circ.Llamar(frm, "AlQuitarDdcc", Nothing, EventArgs.Empty))
            ' Removing TB1 leaves one disc, and the final query shows TB2 is the one left live.
            Assert.Equal(1, selDdcc.Total)
            ' Un disco propio insertado y sin rearmar impide imprimir (rearmado parcial).
            Dim args As Object() = {c1, ""}
            ' An Object() passed to the ParamArray is used as the argument list itself, so the
            ' method is matched as taking two arguments. Invoke also writes any ByRef results back
            ' into this array.
            Assert.False(CBool(Circ.Llamar(frm, "PuedeImprimirCircuito", args)))
        End Using
        Assert.Equal("TB2", CStr(Bd.Escalar("SELECT GROUP_CONCAT(cod_circ_ddcc) FROM DodoM_circuitos_ddcc WHERE f_eliminar IS NULL AND id_circuito = @p0", c1)))
    End Sub

    ''' <summary>
    ''' Covers the per-section page layout, the refusal of a partial emission with nothing selected,
    ''' and one composite dossier per marked circuit.
    ''' </summary>
    <Fact>
    Public Sub Dosier_pagina_de_seccion_emision_parcial_y_compuesto_de_marcados()
        Dim asunto As Integer = 924184
        Dim c1 = Circ.NuevoCircuito(asunto, "R84-A"), c2 = Circ.NuevoCircuito(asunto, "R84-B")
        ' Earlier indexes of the asunto are soft-deleted so the one inserted below is the one
        ' used.
        Bd.Ejecutar("UPDATE DodoM_doc_dosier_indice SET f_eliminar = NOW() WHERE id_asunto = @p0", asunto)
        Dim fn As New Funciones(asunto.ToString(CultureInfo.InvariantCulture), Auth, "0")
        Dim idIndice = Circ.Entero("INSERT INTO DodoM_doc_dosier_indice (cod_dosier, nombre, id_asunto, f_crear) VALUES ('DOSSIER_CALIDAD','Dosier R84',@p0,NOW()) RETURNING id_dosier_indice", asunto)
        ' GuardarSeccion returns the id of the new section, which the page-layout query reads at
        ' the end.
        Dim idSeccion = DocumentoDosierIndice.GuardarSeccion(fn, idIndice, New DocumentoDosierIndice.Seccion With {.Orden = 1, .Cod = "BLINDLIST", .Titulo = "Blind list", .Origen = "GENERAR", .CodFormato = "BLINDLIST"}, 92401)
        Circ.Formato(asunto, "BLINDLIST", "num_ciega", "plano_linea")
        For Each c In {c1, c2}
            ' Both circuits get an own disc, so each has blind-list data to print.
            Bd.Ejecutar("INSERT INTO DodoM_circuitos_ciegas (num_ciega, id_circuito, titularidad, plano_linea) VALUES ('TB1', @p0, 'PROPIO', 'L-R84')", c)
        Next
        Using frm = Circ.Abrir(asunto)
            Circ.Elegir(frm, c1)
            Circ.Pestana(frm, "tp_dosier_config")
            ' Página de la sección: apaisada, guardada en la plantilla.
            Circ.ConDialogos(Sub() Circ.Llamar(frm, "OnDosierPaginaSeccion", Nothing, EventArgs.Empty),
                             Sub(f As Form)
                                 ' The orientation is chosen in the page dialog's combo.
                                 Circ.Campo(Of ComboBox)(f, "_cbOri").SelectedItem = "LANDSCAPE"
                                 ' BeginInvoke posts the save to the message loop, so it runs
                                 ' after this callback returns rather than inside the timer tick
                                 ' that handed over the dialog.
                                 f.BeginInvoke(New MethodInvoker(Sub() Circ.Llamar(f, "AlGuardar", Nothing, EventArgs.Empty)))
                             End Sub)
            ' Emisión parcial sin documentos marcados: se rechaza.
            For Each r As DataRow In Circ.Campo(Of DataTable)(frm, "_dtDosierSecciones").Rows
                ' Every section is unticked so the partial emission has nothing to emit.
                r("sel") = False
            Next
            Assert.Contains("Marque al menos un documento", String.Join("|", Circ.ConDialogos(Sub() Circ.Llamar(frm, "OnDosierGenerarParcial", Nothing, EventArgs.Empty))))
            ' Dosier de los circuitos marcados: uno por circuito.
            Dim sel = Circ.Campo(Of SelectorLista)(frm, "_selCircuitos")
            ' Two marked circuits should give one dossier each.
            sel.Marcar(c1) : sel.Marcar(c2)
            ' At least two notices are awaited before the composite dossier is checked.
            Dim avisos = Circ.ConDialogos(Sub() Circ.Boton(frm, "bt_dosier_marcados").PerformClick(), Nothing, 2)
            ' The notice carries the number of dossiers built, here (2).
            Assert.Contains("Dosier compuesto generado (2)", String.Join("|", avisos))
        End Using
        ' The page layout is stored against the section id returned earlier.
        Assert.Equal("LANDSCAPE", CStr(Bd.Escalar("SELECT orientacion FROM DodoM_doc_seccion_pagina WHERE f_eliminar IS NULL AND id_dosier_seccion = @p0", idSeccion)))
        ' Each marked circuit has an emission record.
        Assert.Equal(2L, CLng(Bd.Escalar("SELECT COUNT(DISTINCT id_circuito) FROM DodoM_circuitos_dossier_emision WHERE id_circuito IN (@p0, @p1)", c1, c2)))
    End Sub

    ''' <summary>
    ''' Covers cell mapping of the cover template. A mapped cell receives the circuit's nomenclatura
    ''' in the generated cover workbook.
    ''' </summary>
    <Fact>
    Public Sub Dosier_portada_con_mapeo_de_celdas()
        Dim asunto As Integer = 924284
        Dim c1 = Circ.NuevoCircuito(asunto, "R84C")
        ' tp is the circuit's nomenclatura. The cover must contain it and is named after it.
        Dim tp = CStr(Bd.Escalar("SELECT nomenclatura FROM gstpr_wm_circuitos WHERE id_circuito = @p0", c1))
        ' Earlier indexes and templates of the asunto are soft-deleted so the ones inserted below
        ' are the only ones found.
        For Each t In {"DodoM_doc_dosier_indice", "DodoM_doc_plantilla_xlsx"}
            Bd.Ejecutar("UPDATE " & t & " SET f_eliminar = NOW() WHERE id_asunto = @p0", asunto)
        Next
        Dim fn As New Funciones(asunto.ToString(CultureInfo.InvariantCulture), Auth, "0")
        Dim idIndice = Circ.Entero("INSERT INTO DodoM_doc_dosier_indice (cod_dosier, nombre, id_asunto, f_crear) VALUES ('DOSSIER_CALIDAD','Dosier portada',@p0,NOW()) RETURNING id_dosier_indice", asunto)
        ' The cover section uses the COVER generator and the template code registered just below.
        DocumentoDosierIndice.GuardarSeccion(fn, idIndice, New DocumentoDosierIndice.Seccion With {.Orden = 1, .Cod = "COVER", .Titulo = "Portada", .Origen = "GENERAR", .CodGenerador = "COVER", .CodPlantilla = "COVER_J84"}, 92401)
        ' The template belongs to this asunto, and its PDF sheet is named Cover.
        Dim idPlantilla = Circ.Entero("INSERT INTO DodoM_doc_plantilla_xlsx (cod_plantilla, nombre, ruta_relativa, hoja_pdf, id_asunto, f_crear) VALUES ('COVER_J84','Portada','tp_melmebex_tp0001.xlsx','Cover',@p0,NOW()) RETURNING id_doc_plantilla", asunto)
        Using frm = Circ.Abrir(asunto)
            Circ.Elegir(frm, c1)
            Circ.Pestana(frm, "tp_dosier_config")
            ' Mapeo de la portada: la celda G17 recibe el TP (override de obra: "Sí").
            Circ.ConDialogos(Sub() Circ.Llamar(frm, "OnDosierMapeoCover", Nothing, EventArgs.Empty),
                             Sub(f As Form)
                                 ' OnAnadir adds a mapping row. Only its cell is filled here, and
                                 ' the stored row comes back with the data code TP.
                                 Circ.Llamar(f, "OnAnadir", Nothing, EventArgs.Empty)
                                 Dim dgv = Circ.Campo(Of DataGridView)(f, "_dgv")
                                 dgv.Rows(dgv.Rows.Count - 1).Cells("celda").Value = "G17"
                                 ' Saving and closing are posted to the message loop so they run
                                 ' after this callback has returned.
                                 f.BeginInvoke(New MethodInvoker(Sub()
                                                                     Circ.Llamar(f, "OnGuardar", Nothing, EventArgs.Empty)
                                                                     f.Close()
                                                                 End Sub))
                             End Sub)
            ' The full dossier generates the cover from the mapped template.
            Dim avisos = Circ.ConDialogos(Sub() Circ.Llamar(frm, "OnDosierGenerarCompleto", Nothing, EventArgs.Empty), Nothing, 2)
            Assert.Contains("COMPLETO generado", String.Join("|", avisos))
        End Using
        ' One live mapping for the template: cell G17 to TP.
        Assert.Equal("G17:TP", CStr(Bd.Escalar("SELECT GROUP_CONCAT(celda, ':', cod_dato) FROM DodoM_doc_plantilla_celda WHERE f_eliminar IS NULL AND id_doc_plantilla = @p0", idPlantilla)))
        ' The cover workbook, named Cover_ plus the nomenclatura, contains the nomenclatura it was
        ' mapped with.
        Assert.Contains(tp, Circ.TextoXlsx(IO.Path.Combine("C:\Solvirel_dodom\Control_Calidad\Circuitos\Dosieres\", "Cover_" & tp & ".xlsx")))
    End Sub

    ''' <summary>
    ''' Covers the emission traffic light: an open A fault blocks its circuit, and the CSV export
    ''' summarises it.
    ''' </summary>
    <Fact>
    Public Sub Semaforo_de_emision_y_su_exportacion()
        Dim asunto As Integer = 924285
        Dim c1 = Circ.NuevoCircuito(asunto, "R85-A"), c2 = Circ.NuevoCircuito(asunto, "R85-B")
        ' Only c1 gets a type A fault, so only c1 should be blocked.
        Bd.Ejecutar("INSERT INTO DodoM_circuitos_faltas (id_circuito, tipo_falta, origen, descripcion, f_falta) VALUES (@p0, 'A', 'CLIENTE', 'Falta A R85', NOW())", c1)
        Dim csv = IO.Path.Combine(IO.Path.GetTempPath(), "semaforo_" & c1.ToString(CultureInfo.InvariantCulture) & ".csv")
        ' An old CSV is removed so the final read checks this run's export.
        IO.File.Delete(csv)
        Using frm = Circ.Abrir(asunto)
            ' Any modal dialog raised while the traffic light opens would be recorded here, and
            ' the test expects none. The 1.5-second pump lets the window load.
            Dim errores = Circ.ConDialogos(Sub()
                                               Circ.Campo(Of Button)(frm, "_btSemaforo").PerformClick()
                                               Circ.Bombear(1500)
                                           End Sub)
            ' The traffic-light window is modeless, so it is fetched from OpenForms and disposed
            ' in Finally.
            Dim sem = Application.OpenForms.OfType(Of CircuitoSemaforoForm)().Single()
            Try
                Assert.Empty(errores)
                Dim dt = Circ.Campo(Of DataTable)(sem, "_dt")
                ' Looks up one circuit's verdict. Single fails if the circuit is missing or
                ' duplicated.
                Dim veredicto = Function(id As Integer) CStr(dt.Rows.Cast(Of DataRow)().Single(Function(r) CInt(r("id_circuito")) = id)("Veredicto"))
                Assert.Equal("BLOQUEADO", veredicto(c1))
                Assert.NotEqual("BLOQUEADO", veredicto(c2))
                ' The save dialog gets the CSV path from the callback, and two notices are
                ' awaited.
                Circ.ConDialogos(Sub() Circ.Llamar(sem, "OnExportar", Nothing, EventArgs.Empty), Sub(f As Form) Circ.ElegirFichero(f, csv), 2)
            Finally
                sem.Dispose()
            End Try
        End Using
        ' The export summarises the blocking cause as a count of A faults.
        Assert.Contains("1 faltas A", IO.File.ReadAllText(csv))
    End Sub

    ''' <summary>
    ''' Covers the obra dossier index: editing it copies the client index, an added section stays in
    ''' the copy, and removing the override returns to the unchanged client index.
    ''' </summary>
    <Fact>
    Public Sub Dosier_indice_de_obra_sobre_el_del_cliente()
        ' The client id is also passed as text to Funciones and to the opened form.
        Const cliente As Integer = 924
        Dim asunto As Integer = 924384
        Dim c1 = Circ.NuevoCircuito(asunto, "R84P")
        ' Indexes of the asunto and client-level indexes with no asunto are soft-deleted, so the
        ' client index inserted below is the one the form starts from.
        Bd.Ejecutar("UPDATE DodoM_doc_dosier_indice SET f_eliminar = NOW() WHERE id_asunto = @p0 OR (id_asunto IS NULL AND id_cliente = @p1)", asunto, cliente)
        ' Funciones is built with the client id so sections are saved against the client index.
        Dim fn As New Funciones(asunto.ToString(CultureInfo.InvariantCulture), Auth, cliente.ToString(CultureInfo.InvariantCulture))
        Dim idCli = Circ.Entero("INSERT INTO DodoM_doc_dosier_indice (cod_dosier, nombre, id_cliente, f_crear) VALUES ('DOSSIER_CALIDAD','Dosier cliente 924',@p0,NOW()) RETURNING id_dosier_indice", cliente)
        DocumentoDosierIndice.GuardarSeccion(fn, idCli, New DocumentoDosierIndice.Seccion With {.Orden = 1, .Cod = "BLINDLIST", .Titulo = "Blind list", .Origen = "GENERAR", .CodFormato = "BLINDLIST"}, 92401)
        ' The form is opened with the client so that it can find the client index.
        Using frm = Circ.Abrir(asunto, cliente.ToString(CultureInfo.InvariantCulture))
            Circ.Elegir(frm, c1)
            Circ.Pestana(frm, "tp_dosier_config")
            ' "Editar índice de obra": copia el del cliente y en ella se añade un apartado.
            Circ.ConDialogos(Sub() Circ.Llamar(frm, "OnDosierPlantillaObra", Nothing, EventArgs.Empty),
                             Sub(f As Form)
                                 ' The section added in the editor is expected to be stored with
                                 ' the code NUEVO after BLINDLIST.
                                 Circ.Llamar(f, "OnAnadir", Nothing, EventArgs.Empty)
                                 ' Save and Close are posted so they run after the callback has
                                 ' returned, once the added row is in place.
                                 f.BeginInvoke(New MethodInvoker(Sub()
                                                                     Circ.Llamar(f, "OnGuardar", Nothing, EventArgs.Empty)
                                                                     f.Close()
                                                                 End Sub))
                             End Sub)
            ' The meta label shows that an obra index is in use. Case is ignored.
            Assert.StartsWith("Plantilla Obra", Circ.Campo(Of Label)(frm, "_lblDosierMeta").Text, StringComparison.OrdinalIgnoreCase)
            ' The obra copy holds the client section followed by the added one, in order.
            Assert.Equal("BLINDLIST,NUEVO", CStr(Bd.Escalar("SELECT GROUP_CONCAT(s.cod_seccion ORDER BY s.orden) FROM DodoM_doc_dosier_indice i JOIN DodoM_doc_dosier_seccion s ON s.id_dosier_indice = i.id_dosier_indice AND s.f_eliminar IS NULL WHERE i.f_eliminar IS NULL AND i.id_asunto = @p0", asunto)))
            ' Quitar el override vuelve al índice del cliente, que no ha cambiado.
            Circ.ConDialogos(Sub() Circ.Llamar(frm, "OnDosierQuitarOverride", Nothing, EventArgs.Empty))
        End Using
        ' No live obra index is left for the asunto after the override is removed.
        Assert.Equal(0L, CLng(Bd.Escalar("SELECT COUNT(*) FROM DodoM_doc_dosier_indice WHERE f_eliminar IS NULL AND id_asunto = @p0", asunto)))
        ' The client index still has only its original section.
        Assert.Equal(1L, CLng(Bd.Escalar("SELECT COUNT(*) FROM DodoM_doc_dosier_seccion WHERE f_eliminar IS NULL AND id_dosier_indice = @p0", idCli)))
    End Sub

End Class

''' <summary>Ayudas de las pruebas de circuitos: filas propias, el formulario abierto desde el rail y sus diálogos.</summary>
Friend Module Circ
    ''' <summary>
    ''' User value passed to Funciones and GestorDocumental in every test.
    ''' </summary>
    Friend Const Auth As String = "92401"

    Friend Function Entero(sql As String, ParamArray p() As Object) As Integer
        Return Convert.ToInt32(Bd.Escalar(sql, p), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' INSERT IGNORE leaves an existing asunto row as it is, so every helper can call this before
    ''' inserting rows that refer to the asunto.
    ''' </summary>
    Friend Sub Asunto(id As Integer)
        Bd.Ejecutar("INSERT IGNORE INTO asuntos (id_asunto, asunto) VALUES (@p0, @p1)", id, "PRUEBA " & id.ToString(CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>Etapa del catálogo de fechas propia del asunto.</summary>
    Friend Function Etapa(idAsunto As Integer, cod As String, familia As String, etiqueta As String) As Integer
        ' orden_familia and orden_tabla are both fixed at 1. The returned id is the one stage
        ' buttons are named after.
        Return Entero("INSERT INTO DodoM_circuitos_fechas (id_asunto, cod_circ_fechas, familia, orden_familia, etiqueta, orden_tabla) VALUES (@p0, @p1, @p2, 1, @p3, 1) RETURNING id_circ_fechas", idAsunto, cod, familia, etiqueta)
    End Function

    ''' <summary>
    ''' The asunto row is ensured first so the isometric can refer to it.
    ''' </summary>
    Friend Function NuevoIsometrico(idAsunto As Integer, cod As String) As Integer
        Asunto(idAsunto)
        Return Entero("INSERT INTO gstpr_wm_isometricos (id_asunto, cod_isometrico, f_crear) VALUES (@p0, @p1, NOW()) RETURNING id_isometrico", idAsunto, cod)
    End Function

    ''' <summary>
    ''' The spool belongs only to its isometric; the circuit is set later by UPDATE where a test
    ''' needs it.
    ''' </summary>
    Friend Function NuevoSpool(idIso As Integer, cod As String) As Integer
        Return Entero("INSERT INTO gstpr_wm_tramos (id_isometrico, cod_tramo, f_crear) VALUES (@p0, @p1, NOW()) RETURNING id_tramo", idIso, cod)
    End Function

    ''' <summary>
    ''' idSpool may be 0 for a joint not tied to a spool. The circuit is left unset and assigned by
    ''' tests with UPDATE.
    ''' </summary>
    Friend Function NuevaUnion(idIso As Integer, idSpool As Integer, cod As String) As Integer
        Return Entero("INSERT INTO gstpr_wm_uniones (id_isometrico, id_tramo, cod_union, f_crear) VALUES (@p0, @p1, @p2, NOW()) RETURNING id_union", idIso, idSpool, cod)
    End Function

    ''' <summary>Texto de las celdas de un .xlsx (cadenas compartidas y en línea).</summary>
    Friend Function TextoXlsx(ruta As String) As String
        ' The workbook is opened read-only; the file must exist.
        Using doc = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(ruta, False)
            Dim wb = doc.WorkbookPart
            Dim partes As New List(Of String)
            ' The shared-string table is optional in a workbook. InnerText joins the text of all
            ' its items.
            If wb.SharedStringTablePart IsNot Nothing Then partes.Add(wb.SharedStringTablePart.SharedStringTable.InnerText)
            ' Worksheet InnerText adds inline strings and cell values, so numbers and inline text
            ' are searched too.
            partes.AddRange(wb.WorksheetParts.Select(Function(w) w.Worksheet.InnerText))
            Return String.Join(" ", partes)
        End Using
    End Function

    ''' <summary>Pasa a la pestaña del circuito (como un clic) y espera su carga.</summary>
    Friend Sub Pestana(frm As Gestion_Circuitos, nombre As String)
        ' Setting SelectedTab fires the same tab change as a click. The 1-second pump lets the tab
        ' load before the caller reads it.
        Campo(Of TabControl)(frm, "tab_circuito").SelectedTab = Campo(Of TabPage)(frm, nombre)
        Bombear(1000)
    End Sub

    ''' <summary>Tipo de fichero de documentos de circuito (protocolo de pruebas) con su carpeta SFTP.</summary>
    Friend Function TipoFicheroCircuito() As Integer
        ' A fixed file-type id. Its upload configuration is created only the first time, and later
        ' calls reuse it.
        Const idTipo As Integer = 924083
        ' The route and upload table are inserted only when the file type has no row, so repeated
        ' runs do not add duplicates.
        If CLng(Bd.Escalar("SELECT COUNT(*) FROM gestorDocumental_gestion_upload WHERE id_tipo_fichero = @p0", idTipo)) = 0 Then
            Dim idRuta = Entero("INSERT INTO rutas (ruta) VALUES ('circuitos_j24') RETURNING id_ruta")
            Bd.Ejecutar("INSERT INTO gestorDocumental_gestion_upload (id_tipo_fichero, tabla_upload, id_ruta) VALUES (@p0, 'wm_uploads_circuitos_protocolo_pruebas', @p1)", idTipo, idRuta)
        End If
        Return idTipo
    End Function

    ''' <summary>Escribe la ruta en el diálogo de abrir fichero y lo acepta.</summary>
    Friend Sub ElegirFichero(f As Form, ruta As String)
        ' The dialog is driven through Invoke on the thread that owns it.
        f.Invoke(New MethodInvoker(Sub()
                                       Dim ctrls = TodosLosControles(f)
                                       ' The path goes into the first combo whose type is exactly
                                       ' ComboBox and whose text has no "*", which skips a filter
                                       ' combo such as "*.pdf".
                                       ctrls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso Not c.Text.Contains("*")).Text = ruta
                                       ' The accept button is matched on Open or Save with any
                                       ' mnemonic "&" stripped.
                                       ctrls.OfType(Of Button)().First(Function(b) {"Open", "Save"}.Contains(b.Text.Replace("&", ""))).PerformClick()
                                   End Sub))
    End Sub

    ''' <summary>Formato de entrega (DodoM_doc_formato) propio del asunto, con sus columnas.</summary>
    Friend Sub Formato(idAsunto As Integer, cod As String, ParamArray campos() As String)
        ' A previous format with the same code for the asunto is soft-deleted first, so only the
        ' new one is live.
        Bd.Ejecutar("UPDATE DodoM_doc_formato SET f_eliminar = NOW() WHERE id_asunto = @p0 AND cod_formato = @p1", idAsunto, cod)
        ' The code also fills the name and title. The sheet, orientation, paper and fit width are
        ' fixed.
        Dim id = Entero("INSERT INTO DodoM_doc_formato (cod_formato, nombre, titulo, hoja, orientacion, papel, ajustar_ancho, id_asunto) VALUES (@p0,@p0,@p0,'Hoja1','L','A4','1',@p1) RETURNING id_doc_formato", cod, idAsunto)
        For i = 0 To campos.Length - 1
            ' One column per field, numbered from 1, with the field also used as its label and a
            ' width of '20'.
            Bd.Ejecutar("INSERT INTO DodoM_doc_formato_columna (id_doc_formato, orden, campo, rotulo, ancho, alineacion) VALUES (@p0, @p1, @p2, @p2, '20', 'L')", id, i + 1, campos(i))
        Next
    End Sub

    ''' <summary>
    ''' Searches all child controls recursively. Single throws if the name matches no button or more
    ''' than one.
    ''' </summary>
    Friend Function Boton(raiz As Control, nombre As String) As Button
        Return CType(raiz.Controls.Find(nombre, True).Single(), Button)
    End Function

    ''' <summary>
    ''' The code gets a random six-hex-digit suffix from a Guid, for example "J79-A-3f9c1a", so
    ''' repeated runs never reuse a code. The same value fills cod_circuito and nomenclatura.
    ''' </summary>
    Friend Function NuevoCircuito(idAsunto As Integer, cod As String) As Integer
        Asunto(idAsunto)
        Return Entero("INSERT INTO gstpr_wm_circuitos (cod_circuito, nomenclatura, id_asunto, f_crear) VALUES (@p0, @p0, @p1, NOW()) RETURNING id_circuito", cod & "-" & Guid.NewGuid().ToString("N").Substring(0, 6), idAsunto)
    End Function

    ''' <summary>Abre Gestion_Circuitos como el rail: Funciones.abrir_gestion_circuitos con el permiso del formulario.</summary>
    Friend Function Abrir(idAsunto As Integer, Optional idCliente As String = "0") As Gestion_Circuitos
        ' Any Gestion_Circuitos left open is disposed, so the Single after opening finds exactly
        ' one.
        For Each f In Application.OpenForms.OfType(Of Gestion_Circuitos)().ToList()
            f.Dispose()
        Next
        Dim fn As New Funciones(idAsunto.ToString(CultureInfo.InvariantCulture), Auth, idCliente)
        ' The permission list grants only access to this form, and the other permission list is
        ' empty.
        fn._permisos = New ArrayList From {"acceso_form_gestion_circuitos"}
        fn._permisos_cptcn = New ArrayList
        ' The form is opened through the same Funciones handler the rail uses.
        fn.abrir_gestion_circuitos(Nothing, EventArgs.Empty)
        Dim frm = Application.OpenForms.OfType(Of Gestion_Circuitos)().Single()
        ' The 1.5-second pump lets the form finish its initial load before the test touches it.
        Bombear(1500)
        Return frm
    End Function

    ''' <summary>Elige el circuito en el selector (como un clic) y espera a que se cargue.</summary>
    Friend Sub Elegir(frm As Gestion_Circuitos, idCircuito As Integer)
        ' SeleccionarPorId behaves like a click, and the 2.5-second pump waits for the circuit's
        ' tabs and cards to load.
        Campo(Of SelectorLista)(frm, "_selCircuitos").SeleccionarPorId(idCircuito)
        Bombear(2500)
    End Sub

    ''' <summary>
    ''' Runs the message loop for ms milliseconds, calling DoEvents every 20 ms. The tests run on
    ''' the UI thread, so the form's timers and posted calls only progress while this pumps.
    ''' </summary>
    Friend Sub Bombear(ms As Integer)
        Dim sw = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < ms
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>
    ''' GetField with NonPublic does not return private members of base classes, so each type up the
    ''' hierarchy is tried, field before property. The final CType throws if the value is not a T.
    ''' </summary>
    Friend Function Campo(Of T)(obj As Object, nombre As String) As T
        Dim tipo = obj.GetType()
        While tipo IsNot Nothing
            Dim fi = tipo.GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If fi IsNot Nothing Then Return CType(fi.GetValue(obj), T)
            Dim pi = tipo.GetProperty(nombre, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If pi IsNot Nothing Then Return CType(pi.GetValue(obj), T)
            tipo = tipo.BaseType
        End While
        ' Reached only when no type in the chain has a field or property with that name.
        Throw New MissingFieldException(obj.GetType().Name, nombre)
    End Function

    ''' <summary>
    ''' Calls any method by name, including private and static ones.
    ''' </summary>
    Friend Function Llamar(obj As Object, metodo As String, ParamArray args() As Object) As Object
        ' The first method with a matching name and parameter count wins. Overloads that differ
        ' only in parameter types cannot be told apart here.
        Dim mi = obj.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).
            First(Function(m) m.Name = metodo AndAlso m.GetParameters().Length = args.Length)
        Try
            ' Invoke wraps the handler's exception, so it is unwrapped.
            Return mi.Invoke(obj, args)
        Catch ex As TargetInvocationException
            ' ExceptionDispatchInfo rethrows the inner exception with its original stack, so an
            ' assertion or error from the form surfaces unchanged. Throw always raises, so the
            ' Return below is never reached.
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ejecuta la acción cerrando cada MessageBox/InputBox que abra (un temporizador del bucle de
    ''' mensajes); responde a las entradas de texto con las respuestas dadas, en orden. Devuelve
    ''' los textos de los avisos.
    ''' </summary>
    Friend Function ConDialogos(accion As Action, ParamArray respuestas() As String) As List(Of String)
        ' Passes no dialog callback and no minimum number of notices, only the typed answers.
        Return ConDialogos(accion, Nothing, 0, respuestas)
    End Function

    ''' <summary>Como ConDialogos; alAbrir se encarga del primer diálogo que no es un aviso (lo rellena y lo cierra él); los demás se aceptan.</summary>
    Friend Function ConDialogos(accion As Action, alAbrir As Action(Of Form), Optional minAvisos As Integer = 0, Optional respuestas() As String = Nothing, Optional hasta As String = Nothing) As List(Of String)
        ' textos gets one entry per modal form seen on each tick, built from its title, string
        ' fields and control texts.
        Dim textos As New List(Of String)
        Dim pendientes As New Queue(Of String)(If(respuestas, {}))
        ' A Windows Forms timer raises Tick through the message loop, including the nested loop of
        ' a modal dialog, so dialogs opened by the action are handled while it is blocked in them.
        Dim t As New Timer With {.Interval = 150}
        AddHandler t.Tick, Sub()
                               ' The open forms are copied to a list because closing them would
                               ' change OpenForms during the loop.
                               For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                   ' Modeless windows, such as the main form, are ignored.
                                   If Not f.Modal Then Continue For
                                   ' A modal form that stays open across ticks is recorded again
                                   ' on each tick, which adds to the count that minAvisos compares
                                   ' against.
                                   textos.Add(String.Join(" ", TodosLosTextos(f)))
                                   ' alAbrir is cleared before it is called, so a dialog opened
                                   ' from inside the callback is handled by the accepting path
                                   ' below. Message boxes are recognised by their type name.
                                   If alAbrir IsNot Nothing AndAlso Not f.GetType().FullName.Contains("MessageBox") Then
                                       Dim a = alAbrir : alAbrir = Nothing
                                       a(f)
                                       Continue For
                                   End If
                                   ' The first TextBox, as in an InputBox, takes the next queued
                                   ' answer. With no answers left it is not touched.
                                   Dim tb = TodosLosControles(f).OfType(Of TextBox)().FirstOrDefault()
                                   If tb IsNot Nothing AndAlso pendientes.Count > 0 Then tb.Text = pendientes.Dequeue()
                                   ' Acepta como el usuario: el botón Aceptar/OK/Sí si lo hay; si no, cierra con OK.
                                   Dim cerrar As MethodInvoker = Sub()
                                                                     ' Accept buttons are matched in English and Spanish
                                                                     ' with any mnemonic "&" stripped.
                                                                     Dim acepta = TodosLosControles(f).OfType(Of Button)().FirstOrDefault(Function(b) {"Aceptar", "OK", "Yes", "Sí"}.Contains(b.Text.Replace("&", "")))
                                                                     If acepta IsNot Nothing Then
                                                                         acepta.PerformClick()
                                                                     Else
                                                                         ' Without a recognised button, the dialog is ended
                                                                         ' with OK.
                                                                         f.DialogResult = DialogResult.OK
                                                                     End If
                                                                     ' Close is only called when clicking did not already
                                                                     ' close or dispose the dialog.
                                                                     If Not f.IsDisposed AndAlso f.Visible Then f.Close()
                                                                 End Sub
                                   ' Invoke is used only when the dialog belongs to another
                                   ' thread.
                                   If f.InvokeRequired Then f.Invoke(cerrar) Else cerrar()
                               Next
                           End Sub
        t.Start()
        Try
            accion()
            ' A short pump lets dialogs opened just after the action returns be seen.
            Bombear(300)
            Dim sw = Stopwatch.StartNew()
            ' Waits while fewer than minAvisos notices were seen or, when hasta is given, while no
            ' notice contains it. It gives up after two minutes without throwing, so a timeout
            ' shows up as a failed assertion on the returned texts.
            While (textos.Count < minAvisos OrElse (hasta IsNot Nothing AndAlso Not textos.Any(Function(x) x.Contains(hasta)))) AndAlso sw.ElapsedMilliseconds < 120000
                Bombear(100)
            End While
        Finally
            ' The timer is stopped in Finally so it cannot keep closing dialogs once this call has
            ' returned, even after an exception.
            t.Stop()
            t.Dispose()
        End Try
        Return textos
    End Function

    ''' <summary>
    ''' Depth-first list of all descendants, each parent before its children. The starting control
    ''' itself is not included.
    ''' </summary>
    Private Function TodosLosControles(c As Control) As IEnumerable(Of Control)
        Dim lista As New List(Of Control)
        For Each h As Control In c.Controls
            lista.Add(h)
            lista.AddRange(TodosLosControles(h))
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Collects the form title, the string fields of the form's type and the texts of all its
    ''' controls, with empty values removed. The result is what the tests search for notice wording.
    ''' </summary>
    Private Function TodosLosTextos(f As Form) As IEnumerable(Of String)
        Dim l As New List(Of String) From {f.Text}
        ' GetFields here returns the fields declared on the form's own type and the public
        ' inherited ones, not private fields of base classes.
        For Each fi In f.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If fi.FieldType Is GetType(String) Then l.Add(Convert.ToString(fi.GetValue(f)))
        Next
        l.AddRange(TodosLosControles(f).Select(Function(c) c.Text))
        Return l.Where(Function(s) Not String.IsNullOrEmpty(s))
    End Function
End Module
