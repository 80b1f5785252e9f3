' Drives the production, isometric, spool and union screens end to end against a MySQL database.
' Each test seeds its own rows under a random subject id, opens a form the way the program does,
' and presses its controls through reflection. It then checks database rows, grid cells or
' generated files. NuevaObra builds the shared chain of rows that most tests start from, and Obra
' carries the ids. Dialogos must exist before a form opens, because its timer answers every modal
' box and records its text for the assertions.
Imports System.Reflection
Imports MySqlConnector

''' <summary>
''' Trabajos J67–J78: producción de equipos, desglose de producción por unión,
''' ejecutado por línea de OT, resumen de producción, isométricos, spools y uniones. Cada prueba
''' crea su asunto (9xxxxx) y sus filas, abre los formularios como los abre el programa y pulsa sus
''' botones; los avisos (MsgBox) se contestan y se registran con <see cref="Dialogos"/>.
''' </summary>
Public Class Trabajos_J67_J78

#Region "Ayudas"
    ''' <summary>
    ''' One shared generator picks every random subject, welder and employee id; NuevaObra shows the
    ''' ranges it produces.
    ''' </summary>
    Private Shared ReadOnly Azar As New Random()
    ''' <summary>
    ''' Passed as the authenticated user id to every form and every Funciones or GestorDocumental
    ''' instance built in these tests.
    ''' </summary>
    Private Const Usuario As String = "9230001"

    ''' <summary>Contesta los MessageBox/InputBox modales que abre el código y guarda su texto.</summary>
    Private NotInheritable Class Dialogos
        Implements IDisposable
        ''' <summary>
        ''' Holds every text found in a modal, in the order the timer found it. Contiene searches
        ''' all of them, while assertions that read Last() depend on that order.
        ''' </summary>
        Public ReadOnly Textos As New List(Of String)
        ''' <summary>Respuestas, en orden, a los siguientes MessageBox (sin respuesta: Sí).</summary>
        Public ReadOnly Respuestas As New Queue(Of DialogResult)
        ''' <summary>
        ''' A Windows Forms timer raises Tick on the UI thread and keeps firing while a modal
        ''' message loop runs. That is what lets it close a box the code under test is blocked on.
        ''' The 40 ms interval bounds how long each dialog stays open.
        ''' </summary>
        Private ReadOnly _t As New Timer With {.Interval = 40}
        ''' <summary>Para diálogos propios (no MessageBox): recibe el formulario modal.</summary>
        Public Manejador As Action(Of Form)
        ''' <summary>Textos que se escriben, en orden, en los InputBox.</summary>
        Public ReadOnly Entradas As New Queue(Of String)
        ''' <summary>
        ''' The timer starts here, so the instance must be created before the first action that can
        ''' raise a dialog. A dialog raised before that would block the test indefinitely.
        ''' </summary>
        Sub New()
            AddHandler _t.Tick, AddressOf Revisar
            _t.Start()
        End Sub
        Private Sub Revisar(sender As Object, e As EventArgs)
            ' Copied with ToList because setting DialogResult closes forms, which would change
            ' Application.OpenForms while it is being enumerated.
            For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                ' Only visible modal forms are handled; the non-modal screens under test are open
                ' at the same time and must be left alone.
                If Not f.Modal OrElse Not f.Visible Then Continue For
                ' A message box is recognised by its runtime type name, and its text is read from
                ' the private msgbox_text field. If that field is not found, campo is Nothing,
                ' Convert.ToString yields an empty string, and that is what gets recorded.
                If f.GetType().Name = "MessageBoxForm" Then
                    Dim campo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    Textos.Add(Convert.ToString(campo?.GetValue(f)))
                    If Environment.GetEnvironmentVariable("J23DEBUG") = "1" Then Console.WriteLine("DIALOGO: " & Textos.Last())
                    ' Queued answers are consumed one per message box, in order. Once the queue is
                    ' empty every further box gets Yes, so a test only needs to queue the answers
                    ' that differ from Yes.
                    f.DialogResult = If(Respuestas.Count > 0, Respuestas.Dequeue(), DialogResult.Yes)
                ElseIf Manejador IsNot Nothing Then
                    ' Once Manejador is set, it receives every non-message-box modal for the rest
                    ' of the using block, so Entradas is never consumed. The handler itself must
                    ' close the form.
                    Manejador(f)
                Else
                    ' Any other modal is treated as an input box: its caption is recorded, the
                    ' first TextBox gets the next queued entry if there is one, and OK closes it.
                    ' With nothing queued, the box is accepted with whatever text it already had.
                    Textos.Add(f.Text)
                    Dim tb = f.Controls.OfType(Of TextBox)().FirstOrDefault()
                    If tb IsNot Nothing AndAlso Entradas.Count > 0 Then tb.Text = Entradas.Dequeue()
                    f.DialogResult = DialogResult.OK
                End If
            Next
        End Sub
        ''' <summary>
        ''' Case-insensitive substring search over all recorded texts, skipping Nothing entries. For
        ''' example, Contiene("proceso cancelado") also matches "Proceso Cancelado".
        ''' </summary>
        Public Function Contiene(texto As String) As Boolean
            Return Textos.Any(Function(t) t IsNot Nothing AndAlso t.IndexOf(texto, StringComparison.OrdinalIgnoreCase) >= 0)
        End Function
        ''' <summary>
        ''' Stopping and disposing the timer ends the automatic answering. A timer left running
        ''' would keep answering dialogs raised by later tests.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _t.Stop()
            _t.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' First throws InvalidOperationException when no button has exactly this text, so a missing
    ''' control fails the test at once.
    ''' </summary>
    Private Shared Function BotonTexto(raiz As Control, texto As String) As Button
        Return Todos(Of Button)(raiz).First(Function(b) b.Text = texto)
    End Function

    ''' <summary>
    ''' With no condition, this only pumps messages for 300 ms so queued UI work can finish. With a
    ''' condition, it polls every 20 ms until the condition holds or ms milliseconds pass (15000 by
    ''' default).
    ''' </summary>
    Private Shared Sub Esperar(Optional condicion As Func(Of Boolean) = Nothing, Optional ms As Integer = 15000)
        Dim fin = Date.Now.AddMilliseconds(If(condicion Is Nothing, 300, ms))
        Do
            Application.DoEvents()
            If condicion IsNot Nothing AndAlso condicion() Then Return
            Threading.Thread.Sleep(20)
        Loop While Date.Now < fin
        ' The condition is evaluated once more rather than failing outright, so one that became
        ' true during the last sleep still passes. Otherwise the timeout fails with its message.
        If condicion IsNot Nothing Then Assert.True(condicion(), "tiempo de espera agotado")
    End Sub

    ''' <summary>
    ''' Looks up an instance method by name alone, public or not. An overloaded name raises
    ''' AmbiguousMatchException, and an unknown name leaves Nothing, so Invoke throws
    ''' NullReferenceException. Used to reach protected or private handlers of the forms.
    ''' </summary>
    Private Shared Function Invocar(obj As Object, metodo As String, ParamArray args() As Object) As Object
        Return obj.GetType().GetMethod(metodo, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(obj, args)
    End Function

    ''' <summary>
    ''' Tries a property first and falls back to a field of the same name, in any visibility. A name
    ''' that is neither makes GetField return Nothing, and the call then throws
    ''' NullReferenceException.
    ''' </summary>
    Private Shared Function Miembro(obj As Object, nombre As String) As Object
        Dim bf = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
        Dim p = obj.GetType().GetProperty(nombre, bf)
        Return If(p IsNot Nothing, p.GetValue(obj), obj.GetType().GetField(nombre, bf).GetValue(obj))
    End Function

    ''' <summary>Clic izquierdo sobre el control, como el del ratón bajo Mono: un Button recibe Click con EventArgs.Empty (ButtonBase.OnMouseUp).</summary>
    Private Shared Sub Pulsar(c As Control)
        ' A lookup that returned Nothing fails here as a clear assertion instead of surfacing as
        ' an exception inside the reflection call.
        Assert.NotNull(c)
        ' OnClick is invoked directly, so the click handlers run synchronously and their database
        ' writes are done when this returns, except work handed to background workers. Non-button
        ' controls receive a left-button MouseEventArgs, so handlers that cast e to that type
        ' still work.
        c.GetType().GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {If(TypeOf c Is Button, EventArgs.Empty, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))})
        ' Pumps messages once so controls that the click rebuilt, such as new buttons or grid
        ' rows, exist before the next lookup.
        Application.DoEvents()
    End Sub

    ''' <summary>Marca un botón de selección como lo hace Funciones.activar_boton con el ratón.</summary>
    Private Shared Sub Marcar(bt As Button)
        bt.Tag = 1
        bt.BackColor = Color.PaleGreen
    End Sub

    ''' <summary>
    ''' Asunto con contrato, unidad, tipo de equipo, equipo en la unidad, tarea con un isométrico,
    ''' dos uniones (estado, características) y un soldador homologado en el WPS de su combinación.
    ''' </summary>
    Private Class Obra
        ''' <summary>
        ''' Ids of the seeded rows, each taken from its insert. Tests use them to find buttons
        ''' labelled "(id)" and to query results.
        ''' </summary>
        Public Asunto, Contrato, Unidad, ContratoUnidad, TipoEquipo, Equipo, UnidadEquipo, Tarea, Iso, Wps, Soldador As Integer
        ''' <summary>
        ''' Ids of the live unions NuevaObra created, in creation order. Extra unions that a test
        ''' adds itself are not stored here.
        ''' </summary>
        Public Uniones As New List(Of Integer)
        ''' <summary>
        ''' Text codes derived from the subject id; for example, Asunto 912345 gives ISO-912345 and
        ''' EQ912345.
        ''' </summary>
        Public CodIso, CodEquipo As String
    End Class

    ''' <summary>
    ''' Seeds the rows in dependency order, each insert using ids from earlier ones. conUniones may
    ''' be 0, which leaves Uniones empty but still creates the isometric, the WPS and the welder.
    ''' </summary>
    Private Shared Function NuevaObra(Optional conUniones As Integer = 2) As Obra
        Dim o As New Obra
        ' Random.Next excludes its upper bound, so subjects fall in 900000..999998. A repeated id
        ' is possible, and INSERT IGNORE on the subject row keeps that from failing the insert.
        o.Asunto = 900000 + Azar.Next(0, 99999)
        Bd.Ejecutar("INSERT IGNORE INTO asuntos (id_asunto, asunto) VALUES (@p0, @p1)", o.Asunto, "ASUNTO J23 " & o.Asunto)
        ' The contract code repeats the subject id (C912345 for subject 912345), so rows from
        ' different runs carry different codes.
        o.Contrato = Nuevo("DodoM_contrato_cliente", "id_asunto, id_cliente, cod_contrato", o.Asunto, 1, "C" & o.Asunto)
        o.Unidad = Nuevo("DodoM_norravex_unidad", "cod_unidad, n_unidad", "U" & o.Asunto, 1)
        o.ContratoUnidad = Nuevo("DodoM_norravex_contrato_unidad", "id_unidad, id_contrato_cliente", o.Unidad, o.Contrato)
        o.TipoEquipo = Nuevo("DodoM_norravex_tipo_equipo", "cod_tipo_equipo", "TE" & o.Asunto)
        o.CodEquipo = "EQ" & o.Asunto
        o.Equipo = Nuevo("DodoM_norravex_equipos", "cod_equipo, id_tipo_equipo, id_cliente", o.CodEquipo, o.TipoEquipo, 1)
        o.UnidadEquipo = Nuevo("DodoM_norravex_unidad_equipo", "id_contrato_unidad, id_equipo", o.ContratoUnidad, o.Equipo)
        o.Tarea = Nuevo("DodoM_tipificado_tareas", "id_unidad_equipo, descripcion, id_tarea_tipo", o.UnidadEquipo, "Tarea J23", 1)
        o.CodIso = "ISO-" & o.Asunto
        ' The isometric belongs to the subject and the seeded contract unit. The next insert links
        ' it to the task, which is how J69 reaches its unions.
        o.Iso = Nuevo("gstpr_wm_isometricos", "id_asunto, cod_isometrico, id_contrato_unidad", o.Asunto, o.CodIso, o.ContratoUnidad)
        Bd.Ejecutar("INSERT INTO DodoM_tipificado_tareas_iso (id_tipificado_tarea, id_isometrico) VALUES (@p0, @p1)", o.Tarea, o.Iso)
        o.Wps = Nuevo("gstpr_calidad_wps", "procedimiento", "WPS-" & o.Asunto)
        ' The combination key is specification = subject id, union type = 1, materials = subject
        ' id. Every union's characteristics row below uses the same three values, so each seeded
        ' union matches this WPS.
        Bd.Ejecutar("INSERT INTO DodoM_combinaciones_wps_hash (id_especificacion, id_tipo_union, id_materiales, id_wps, proceso_soldadura) VALUES (@p0, @p1, @p2, @p3, 'GTAW')", o.Asunto, 1, o.Asunto, o.Wps)
        For i = 1 To conUniones
            Dim u = Nuevo("gstpr_wm_uniones", "id_isometrico, cod_union", o.Iso, "U" & i)
            ' All three state columns start at 1. J69 then expects manufacturing state 2 after
            ' phase 1 and 4 after phase 3.
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_estados_union (id_union, id_estado_activo, id_estado_ensayo, id_estado_fabricacion) VALUES (@p0, 1, 1, 1)", u)
            ' cod_especificacion and material both receive @p2, the subject id, so that they line
            ' up with the WPS combination row.
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, id_isometrico, tipo_union, cod_especificacion, material) VALUES (@p0, @p1, 1, @p2, @p2)", u, o.Iso, o.Asunto)
            o.Uniones.Add(u)
        Next
        ' 9000000 plus 0..999998 gives welder codes from 9000000 to 9999998, above the subject
        ' range, so the two id spaces never overlap.
        o.Soldador = 9000000 + Azar.Next(0, 999999)
        Bd.Ejecutar("INSERT INTO empleados (cod_empleado, nombre, apellidos, cod_soldador) VALUES (@p0, 'JUAN', @p1, @p2)", o.Soldador, "J23SOLD" & o.Soldador, "S" & o.Soldador)
        ' The approval date is 30 days before the database's current date (CURDATE), so it lies in
        ' the past on any day the test runs.
        Bd.Ejecutar("INSERT INTO DodoM_HomologacionSoldadores (cod_empleado, id_wps, f_homologacion) VALUES (@p0, @p1, CURDATE() - INTERVAL 30 DAY)", o.Soldador, o.Wps)
        Return o
    End Function
#End Region

#Region "J69 Desglose de producción"
    ''' <summary>
    ''' Opens the production breakdown preset to the seeded subject, task, contract unit and
    ''' equipment type. It then blocks until the employee-loading worker is idle, so the employee
    ''' choices that follow do not race with it.
    ''' </summary>
    Private Shared Function AbrirDesglose(o As Obra) As DesgloseProduccionInversiones
        Dim frm As New DesgloseProduccionInversiones With {._asunto = o.Asunto, ._auth_id = Usuario, ._id_cliente = "1", .id_tipificado_tarea = o.Tarea,
                                                          .id_contrato_unidad = o.ContratoUnidad, .id_tipo_equipo = o.TipoEquipo}
        frm.Show()
        ' The worker is a private member of the form, so Miembro fetches it by name.
        Dim worker = DirectCast(Miembro(frm, "Cargar_empleados_worker"), ComponentModel.BackgroundWorker)
        Esperar(Function() Not worker.IsBusy)
        Return frm
    End Function

    ''' <summary>
    ''' Writes the employee as "(code)", the same form used for every id typed into a box in these
    ''' tests, then presses the role button, such as bt_tub1 or bt_sold1.
    ''' </summary>
    Private Shared Sub ElegirEmpleado(frm As Form, cod As Integer, boton As String)
        Buscar(Of TextBox)(frm, "tb_empleado").Text = "(" & cod & ")"
        Pulsar(Buscar(Of Button)(frm, boton))
    End Sub

    <Fact>
    Public Sub J69_Desglose_produccion_armado_y_soldado_con_wps()
        Dim o = NuevaObra()
        ' La unión requiere dos WPS y el soldador solo está homologado en el segundo.
        Dim wps2 = Nuevo("gstpr_calidad_wps", "procedimiento", "WPS2-" & o.Asunto)
        ' Uses the same specification, union type and materials as the first WPS, so the union now
        ' has two candidate procedures.
        Bd.Ejecutar("INSERT INTO DodoM_combinaciones_wps_hash (id_especificacion, id_tipo_union, id_materiales, id_wps, proceso_soldadura) VALUES (@p0, 1, @p0, @p1, 'GTAW')", o.Asunto, wps2)
        ' Moves the welder's only approval to the second WPS, so matching must pick wps2 instead
        ' of the first combination.
        Bd.Ejecutar("UPDATE DodoM_HomologacionSoldadores SET id_wps = @p1 WHERE cod_empleado = @p0", o.Soldador, wps2)
        ' Ni la unión anulada U3, ni la fila de características antigua de U1, ni la unión de un isométrico quitado de la tarea cuentan.
        Nuevo("gstpr_wm_uniones", "id_isometrico, cod_union, f_anular", o.Iso, "U3", Date.Now)
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, id_isometrico, tipo_union, f_eliminar) VALUES (@p0, @p1, 1, NOW())", o.Uniones(0), o.Iso)
        ' Created already removed (f_eliminar set) but still linked to the task, so only the
        ' isometric's own removal can keep its union Q1 out.
        Dim isoQuitado = Nuevo("gstpr_wm_isometricos", "id_asunto, cod_isometrico, id_contrato_unidad, f_eliminar", o.Asunto, "ISOQ-" & o.Asunto, o.ContratoUnidad, Date.Now)
        Bd.Ejecutar("INSERT INTO DodoM_tipificado_tareas_iso (id_tipificado_tarea, id_isometrico) VALUES (@p0, @p1)", o.Tarea, isoQuitado)
        Nuevo("gstpr_wm_uniones", "id_isometrico, cod_union", isoQuitado, "Q1")
        ' Dialogos is created before the form so that every box raised while loading or saving
        ' gets answered.
        Using dlg As New Dialogos()
            Dim frm = AbrirDesglose(o)
            Try
                Assert.Contains("ASUNTO J23 " & o.Asunto, frm.Text)
                ' Isometric buttons are named bt_iso_<id>; pressing this one fills the union panel
                ' used by the steps below.
                Pulsar(Buscar(Of Button)(frm, "bt_iso_" & o.Iso))
                ElegirEmpleado(frm, o.Soldador, "bt_tub1")
                ' bt_todos is searched inside gb_uniones, fetched as a member of the form, so the
                ' lookup is limited to the union panel.
                Pulsar(Buscar(Of Button)(DirectCast(Miembro(frm, "gb_uniones"), Control), "bt_todos"))
                ' Phase 1 is pressed with the welder in the first tubero slot. Esperar with no
                ' condition then pumps for 300 ms so the save settles before the queries.
                Pulsar(Buscar(Of Button)(frm, "bt_fase_1"))
                Esperar()
                For Each u In o.Uniones
                    ' Each live union must have the welder's code in tubero1 of its active
                    ' production row and manufacturing state 2.
                    Assert.Equal(o.Soldador.ToString(), Txt("SELECT tubero1 FROM gstpr_wm_datos_produccion_union WHERE f_eliminar IS NULL AND id_union=@p0", u))
                    Assert.Equal(2, Id("SELECT id_estado_fabricacion FROM gstpr_wm_datos_estados_union WHERE id_union=@p0", u))
                Next
                ' Soldado: el soldador 1 casa el WPS de la unión y se guarda con la producción.
                ElegirEmpleado(frm, o.Soldador, "bt_sold1")
                Dim dtg = Buscar(Of DataGridView)(frm, "dtg_avances_union")
                ' Two rows means only U1 and U2 are listed. The cancelled U3, the removed
                ' characteristics row of U1 and Q1 of the removed isometric would each add a row
                ' if they were included.
                Assert.Equal(2, dtg.Rows.Count)
                ' The wps cell must contain "[<wps2 id>]", proving the match used the welder's
                ' approval rather than the first combination.
                Assert.Contains("[" & wps2 & "]", Convert.ToString(dtg.Rows(0).Cells("wps").Value))
                Pulsar(Buscar(Of Button)(DirectCast(Miembro(frm, "gb_uniones"), Control), "bt_todos"))
                Pulsar(Buscar(Of Button)(frm, "bt_fase_3"))
                Esperar()
                ' El resumen nombra el procedimiento del WPS casado.
                Assert.Contains("requerido=" & wps2 & " (WPS2-" & o.Asunto & ")", frm.OwnedForms.Last(Function(a) a.Text = "Proceso producción").Controls.OfType(Of Label)().Single().Text)
                For Each u In o.Uniones
                    Assert.Equal(wps2.ToString(), Txt("SELECT wps FROM gstpr_wm_datos_produccion_union WHERE f_eliminar IS NULL AND id_union=@p0", u))
                    Assert.Equal(o.Soldador.ToString(), Txt("SELECT soldador1 FROM gstpr_wm_datos_produccion_union WHERE f_eliminar IS NULL AND id_union=@p0", u))
                    ' After welding, the same active row carries soldador1 and wps, and the state
                    ' moves to 4.
                    Assert.Equal(4, Id("SELECT id_estado_fabricacion FROM gstpr_wm_datos_estados_union WHERE id_union=@p0", u))
                Next
                ' With both live unions welded, the task reads 100 %, so the excluded unions are
                ' left out of the denominator too.
                Assert.Equal("100 %", Buscar(Of Button)(frm, "bt_avance_tarea").Text)
            Finally
                frm.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "J70 Ejecutado por línea de OT"
    <Fact>
    Public Sub J70_Ejecutado_por_linea_de_ot_pivot_por_dia()
        ' Builds a minimal subject of its own instead of calling NuevaObra: one OT, one price-list
        ' line at unit price 10, and a committed quantity of 20.
        Dim asunto = 900000 + Azar.Next(0, 99999)
        Bd.Ejecutar("INSERT IGNORE INTO asuntos (id_asunto, asunto) VALUES (@p0, @p1)", asunto, "ASUNTO J23 " & asunto)
        Dim ot = Nuevo("DodoM_ots", "cod_ot, indice, id_asunto", "OT" & asunto, 1, asunto)
        Dim linea = Nuevo("gstpr_prod_preciario", "linea, descripcion, id_asunto, precio_unitario", "7", "Soldadura J23", asunto, 10)
        Bd.Ejecutar("INSERT INTO DodoM_norravex_ce_comprometido (id_ot, id_preciario, c_comprometido) VALUES (@p0, @p1, '20')", ot, linea)
        Using dlg As New Dialogos()
            ' The permission list grants only the access key of the executed-breakdown screen;
            ' Ver_desglose_ejecutado opens that screen.
            Dim f As New Funciones(asunto.ToString(), Usuario, "1") With {._permisos = New ArrayList From {"acceso_form_desglose_ejecutado"}}
            f.Ver_desglose_ejecutado(Nothing, ot)
            ' Single fails if the call opened no breakdown form or more than one.
            Dim frm = Application.OpenForms.OfType(Of Desglose_ejecutado)().Single()
            Try
                ' With no executed rows yet, opening the screen already raises the no-data box.
                Assert.True(dlg.Contiene("No hay datos que mostrar"))
                Dim tlp = Buscar(Of TableLayoutPanel)(frm, "tlp_funciones")
                ' The line id is typed as "(id)", the same form used in every search box here.
                Buscar(Of TextBox)(tlp, "tb_linea").Text = "(" & linea & ")"
                Buscar(Of TextBox)(tlp, "tb_cantidad").Text = "5"
                Buscar(Of DateTimePicker)(tlp, "dtp_fecha").Value = New Date(2024, 3, 5)
                Pulsar(Buscar(Of Button)(tlp, "bt_mas"))
                ' The confirmation gets the default Yes, so the executed row is saved.
                Assert.True(dlg.Contiene("¿Desea añadir una nueva linea ejecutada?"))
                Assert.Equal(5D, Convert.ToDecimal(Escalar("SELECT c_ejecutado FROM DodoM_norravex_ce_ejecutado WHERE f_eliminar IS NULL AND id_ot=@p0 AND id_preciario=@p1 AND DATE(f_ejecutar)='2024-03-05'", ot, linea)))
                ' La rejilla pivota por día: tras las siete columnas fijas, una columna "03-05" con la cantidad.
                Dim dtg = Buscar(Of DataGridView)(frm, "dtg_desglose_ejecutado")
                ' Index 7 is the first column after the seven fixed ones. Each day column is named
                ' after its date in month-day (MM-dd) form.
                Assert.Equal("03-05", dtg.Columns(7).Name)
                Assert.Equal(5D, Convert.ToDecimal(dtg.Rows(0).Cells("03-05").Value))
                Dim comparar = Buscar(Of DataGridView)(frm, "dtg_comparar_comprometido_ejecutado")
                ' Counts only real rows; IsNewRow excludes the placeholder row a grid shows for
                ' new entries.
                Assert.Equal(2, comparar.Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow))
                ' Quitar: la fila seleccionada queda dada de baja.
                dtg.ClearSelection()
                dtg.Rows(0).Selected = True
                ' bt_menos acts on the selected grid row, which is why the selection is cleared
                ' and row 0 selected first.
                Pulsar(Buscar(Of Button)(tlp, "bt_menos"))
                Assert.Equal("", Txt("SELECT c_ejecutado FROM DodoM_norravex_ce_ejecutado WHERE f_eliminar IS NULL AND id_ot=@p0", ot))
                ' Una cantidad con decimales, escrita con coma como en los equipos (es-ES), se guarda y se suma como 2,5.
                Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
                ' Under es-ES the comma is the decimal separator for any parsing done on this
                ' thread during the press.
                Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("es-ES")
                Try
                    Buscar(Of TextBox)(tlp, "tb_cantidad").Text = "2,5"
                    Buscar(Of DateTimePicker)(tlp, "dtp_fecha").Value = New Date(2026, 12, 2)
                    Pulsar(Buscar(Of Button)(tlp, "bt_mas"))
                Finally
                    ' Restored in Finally, so a failure inside does not leave later tests parsing
                    ' with the Spanish culture.
                    Threading.Thread.CurrentThread.CurrentCulture = cultura
                End Try
                ' "2,5" must be stored as 2.5, not 25. The earlier 5 was removed, so the active
                ' sum is just this new row.
                Assert.Equal(2.5D, Convert.ToDecimal(Escalar("SELECT SUM(c_ejecutado) FROM DodoM_norravex_ce_ejecutado WHERE f_eliminar IS NULL AND id_ot=@p0", ot)))
                ' The new date gets its own day column, again named by month and day.
                Assert.Equal(2.5D, Convert.ToDecimal(Buscar(Of DataGridView)(frm, "dtg_desglose_ejecutado").Rows(0).Cells("12-02").Value))
            Finally
                frm.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "J67 Producción de equipos"
    ''' <summary>
    ''' Fetches a form's container by member name and casts it to Control; a missing member throws
    ''' inside Miembro.
    ''' </summary>
    Private Shared Function Grupo(frm As Form, nombre As String) As Control
        Return DirectCast(Miembro(frm, nombre), Control)
    End Function

    ''' <summary>
    ''' Matches a button whose text or name starts with "(id)". The closing parenthesis keeps id 12
    ''' from matching "(123)". First throws when no button matches.
    ''' </summary>
    Private Shared Function BotonId(raiz As Control, idDato As Integer) As Button
        Return Todos(Of Button)(raiz).First(Function(b) b.Text.StartsWith("(" & idDato & ")") OrElse b.Name.StartsWith("(" & idDato & ")"))
    End Function

    ''' <summary>
    ''' Opens the equipment production screen and presses the seeded contract unit and equipment
    ''' type, so later steps work inside that unit and type.
    ''' </summary>
    Private Shared Function AbrirProduccionEquipos(o As Obra) As Produccion_equipos
        Dim frm As New Produccion_equipos With {._asunto = o.Asunto, ._auth_id = Usuario, ._id_cliente = "1"}
        frm.Show()
        ' Pumps once so the unit and type buttons built on load exist before they are looked up.
        Application.DoEvents()
        Pulsar(BotonId(Grupo(frm, "gb_unidad_contrato"), o.ContratoUnidad))
        Pulsar(BotonId(Grupo(frm, "gb_tipos_equipos"), o.TipoEquipo))
        Return frm
    End Function

    <Fact>
    Public Sub J67_Produccion_equipos_alta_fases_y_avance()
        ' Three unions, so the task's welded share comes out as 2 of 3 in the summary below.
        Dim o = NuevaObra(3)
        ' La tarea: U4 anulada, U1 con una fila de características antigua (quitada), U1 y U2 soldadas (2 de 3).
        Nuevo("gstpr_wm_uniones", "id_isometrico, cod_union, f_anular", o.Iso, "U4", Date.Now)
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, id_isometrico, tipo_union, f_eliminar) VALUES (@p0, @p1, 1, NOW())", o.Uniones(0), o.Iso)
        ' State 4, the value J69 expects after welding, is set directly on U1 and U2.
        Bd.Ejecutar("UPDATE gstpr_wm_datos_estados_union SET id_estado_fabricacion = 4 WHERE id_union IN (@p0, @p1)", o.Uniones(0), o.Uniones(1))
        ' is_soldada = 1 on the phase. Its weight of 0.5 and order 1 are set per equipment type on
        ' the next line.
        Dim fase = Nuevo("DodoM_norravex_fases", "cod_fase, is_soldada", "SOLD" & o.Asunto, 1)
        Dim faseTipo = Nuevo("DodoM_norravex_fases_tipo_equipo", "id_fase, id_asunto, id_tipo_equipo, orden, peso", fase, o.Asunto, o.TipoEquipo, 1, 0.5)
        Using dlg As New Dialogos()
            Dim frm = AbrirProduccionEquipos(o)
            Try
                ' Alta del equipo en la unidad y tipo elegidos.
                Buscar(Of RadioButton)(frm, "rb_configurar").Checked = True
                ' Configuration mode is selected before typing the new equipment's code, which is
                ' created in the unit and type pressed on opening.
                Buscar(Of TextBox)(frm, "tb_nuevo_equipo").Text = "EQN" & o.Asunto
                Pulsar(Buscar(Of Button)(frm, "bt_guardar_nuevo_equipo"))
                ' On failure, the assertion message lists every recorded dialog text, joined with
                ' " | ".
                Assert.True(dlg.Contiene("se ha creado correctamente"), String.Join(" | ", dlg.Textos))
                ' The new equipment must be linked to the selected contract unit and carry the
                ' selected type; the returned link id is used in the phase steps.
                Dim unidadEquipo = Id("SELECT ue.id_unidad_equipo FROM DodoM_norravex_unidad_equipo ue JOIN DodoM_norravex_equipos e ON e.id_equipo = ue.id_equipo " &
                                      "WHERE e.cod_equipo = @p0 AND e.id_tipo_equipo = @p1 AND ue.id_contrato_unidad = @p2", "EQN" & o.Asunto, o.TipoEquipo, o.ContratoUnidad)
                ' Un nombre que ya tienen un equipo de este tipo y otro de otro tipo: la unidad se vincula al de este tipo.
                Dim mismoTipo = Nuevo("DodoM_norravex_equipos", "cod_equipo, id_tipo_equipo, id_cliente", "EQR" & o.Asunto, o.TipoEquipo, 1)
                ' Uses the same code with the negated type id, which no seeded type has, so only
                ' filtering by type can tell the two rows apart.
                Nuevo("DodoM_norravex_equipos", "cod_equipo, id_tipo_equipo, id_cliente", "EQR" & o.Asunto, -o.TipoEquipo, 1)
                Pulsar(BotonId(Grupo(frm, "gb_tipos_equipos"), o.TipoEquipo))
                Buscar(Of RadioButton)(frm, "rb_configurar").Checked = True
                Buscar(Of TextBox)(frm, "tb_nuevo_equipo").Text = "EQR" & o.Asunto
                Pulsar(Buscar(Of Button)(frm, "bt_guardar_nuevo_equipo"))
                ' Exactly one active link to the same-type row. A link made to the other row would
                ' not match mismoTipo.
                Assert.Equal(1, Id("SELECT COUNT(*) FROM DodoM_norravex_unidad_equipo WHERE f_eliminar IS NULL AND id_contrato_unidad=@p0 AND id_equipo=@p1", o.ContratoUnidad, mismoTipo))
                ' Fases: la fase del tipo queda aplicada al equipo con avance 0.
                Pulsar(BotonId(Grupo(frm, "gb_tipos_equipos"), o.TipoEquipo))
                Buscar(Of RadioButton)(frm, "rb_configurar").Checked = True
                Pulsar(BotonId(Grupo(frm, "gb_equipos"), unidadEquipo))
                ' Phase buttons are identified by the id of the phase-equipment-type row, not by
                ' the phase itself.
                Pulsar(BotonId(Grupo(frm, "gb_fases"), faseTipo))
                Pulsar(Buscar(Of Button)(frm, "bt_guardar_fases_equipo"))
                Dim aplicada = Id("SELECT id_fase_aplicada FROM DodoM_norravex_fases_aplicadas WHERE f_eliminar IS NULL AND id_unidad_equipo=@p0 AND id_fase_tipo_equipo=@p1", unidadEquipo, faseTipo)
                ' Applying the phase also leaves an active progress row of 0 for it.
                Assert.Equal(0D, Convert.ToDecimal(Bd.Escalar("SELECT avance FROM DodoM_norravex_avances_equipos WHERE f_eliminar IS NULL AND id_fase_aplicada=@p0", aplicada)))
                ' Ties the applied phase to the seeded task, the path the summary by task follows
                ' later in this test.
                Bd.Ejecutar("INSERT INTO DodoM_tipificado_fase_tarea (id_fase_aplicada, id_tipificado_tarea) VALUES (@p0, @p1)", aplicada, o.Tarea)
                ' Avance al 50 %.
                Buscar(Of RadioButton)(frm, "rb_avances").Checked = True
                Pulsar(BotonId(Grupo(frm, "gb_equipos"), unidadEquipo))
                Pulsar(BotonId(Grupo(frm, "gb_fases"), faseTipo))
                ' The 050 button records 50 on the active progress row of the applied phase.
                Pulsar(Buscar(Of Button)(frm, "bt_guardar_avance_050"))
                Assert.Equal(50D, Convert.ToDecimal(Bd.Escalar("SELECT avance FROM DodoM_norravex_avances_equipos WHERE f_eliminar IS NULL AND id_fase_aplicada=@p0", aplicada)))
                ' Una fase del mismo nombre quitada del tipo, que el equipo tenía al 100 %, no suma en la rejilla.
                Dim faseQuitada = Nuevo("DodoM_norravex_fases_tipo_equipo", "id_fase, id_asunto, id_tipo_equipo, orden, peso, f_eliminar", fase, o.Asunto, o.TipoEquipo, 1, 0.5, Date.Now)
                ' The removed phase-type row keeps the same phase and order and gets a progress of
                ' 100. A grid that ignored f_eliminar would show something other than the live 50.
                Bd.Ejecutar("INSERT INTO DodoM_norravex_avances_equipos (id_fase_aplicada, avance) VALUES (@p0, 100)", Nuevo("DodoM_norravex_fases_aplicadas", "id_unidad_equipo, id_fase_tipo_equipo", unidadEquipo, faseQuitada))
                ' La rejilla de estado pivota el avance por fase.
                Pulsar(BotonId(Grupo(frm, "gb_tipos_equipos"), o.TipoEquipo))
                Dim dtg = Buscar(Of DataGridView)(frm, "dtg_avances")
                Dim fila = dtg.Rows.Cast(Of DataGridViewRow)().First(Function(r) Convert.ToString(r.Cells("cod_equipo").Value) = "EQN" & o.Asunto)
                ' Column 3 of that equipment's row holds the pivoted progress of the live phase.
                Assert.Equal(50D, Convert.ToDecimal(fila.Cells(3).Value))
                ' Resumen de avances por tareas.
                Pulsar(Buscar(Of Button)(frm, "bt_resumen_avances"))
                Dim resumen = Buscar(Of DataGridView)(frm, "dtg_avances_tareas")
                ' 66.67 % is 2 welded out of 3 live unions: 2 / 3 = 0.6667, shown with two
                ' decimals. Neither the cancelled U4 nor U1's removed characteristics row may
                ' change that count.
                Assert.Equal("66.67 %", Convert.ToString(resumen.Rows.Cast(Of DataGridViewRow)().First(Function(r) Convert.ToString(r.Cells("cod_equipo").Value) = "EQN" & o.Asunto).Cells(3).Value))
                Assert.DoesNotContain(dlg.Textos, Function(t) t.StartsWith("Error"))
                ' Un tipo sin fases en el asunto (COLAS, del catálogo): el resumen queda vacío, sin caerse.
                Pulsar(BotonId(Grupo(frm, "gb_tipos_equipos"), 1))
                ' Type 1, pressed just above, has no phases in this subject, so the summary has
                ' nothing to show.
                Pulsar(Buscar(Of Button)(frm, "bt_resumen_avances"))
                ' No DataGridView is built inside gb_multifuncional when the summary has no rows.
                Assert.Empty(Todos(Of DataGridView)(Buscar(Of GroupBox)(frm, "gb_multifuncional")))
                ' Sin unidad ni tipo elegidos, el resumen avisa de que no hay datos.
                Dim vacio As New Produccion_equipos With {._asunto = o.Asunto, ._auth_id = Usuario, ._id_cliente = "1"}
                ' A second instance with no unit or type pressed, shown only for the empty-summary
                ' warning.
                vacio.Show()
                Pulsar(Buscar(Of Button)(vacio, "bt_resumen_avances"))
                vacio.Close()
                ' The warning was recorded by the timer while the press ran, so checking after
                ' Close only reads the list.
                Assert.True(dlg.Contiene("No hay datos que procesar"))
            Finally
                frm.Close()
                ' Deleting by equipment code removes both EQR rows, including the one with the
                ' negated type, along with their unit links.
                Bd.Ejecutar("DELETE ue FROM DodoM_norravex_unidad_equipo ue JOIN DodoM_norravex_equipos e ON e.id_equipo = ue.id_equipo WHERE e.cod_equipo = @p0", "EQR" & o.Asunto)
                Bd.Ejecutar("DELETE FROM DodoM_norravex_equipos WHERE cod_equipo = @p0", "EQR" & o.Asunto)
            End Try
        End Using
    End Sub
#End Region

#Region "J68 Tareas del equipo y vínculos OT / preciario"
    <Fact>
    Public Sub J68_Tareas_de_equipo_y_vinculos_ot_preciario()
        ' No unions are needed here; the test works on OT links, price lines and tasks.
        Dim o = NuevaObra(0)
        Dim ot = Nuevo("DodoM_ots", "cod_ot, indice, id_asunto", "OT" & o.Asunto, 1, o.Asunto)
        Dim linea = Nuevo("gstpr_prod_preciario", "linea, descripcion, id_asunto", "9", "Prefabricado J23", o.Asunto)
        ' Otra OT del equipo, ya eliminada en Configurar_ot, y otra línea ya vinculada a la OT.
        Nuevo("DodoM_norravex_equipos_ots_produccion", "id_ot, id_unidad_equipo", Nuevo("DodoM_ots", "cod_ot, indice, id_asunto, f_eliminar", "OTB" & o.Asunto, 1, o.Asunto, Date.Now), o.UnidadEquipo)
        Dim linea2 = Nuevo("gstpr_prod_preciario", "linea, descripcion, id_asunto", "10", "Montaje J68", o.Asunto)
        ' linea2 is already linked, so after linea is unlinked the OT must keep exactly linea2.
        Nuevo("DodoM_ots_lineas_preciario", "id_ot, id_preciario", ot, linea2)
        Dim tipoTarea = Nuevo("DodoM_tipificado_tareas_tipo", "descripcion", "Tipo J23 " & o.Asunto)
        Using dlg As New Dialogos()
            ' El diálogo de tipo de tarea: se marca el tipo de la prueba y se acepta.
            dlg.Manejador = Sub(f)
                                ' Handles the task-type dialog: it checks the radio button for
                                ' this test's type and presses bt_aceptar, so the dialog closes
                                ' through its own code. If the type is not listed, nothing is
                                ' checked.
                                Dim rb = Todos(Of RadioButton)(f).FirstOrDefault(Function(r) r.Text = "Tipo J23 " & o.Asunto)
                                If rb IsNot Nothing Then rb.Checked = True
                                Pulsar(Buscar(Of Button)(f, "bt_aceptar"))
                            End Sub
            Dim frm = AbrirProduccionEquipos(o)
            Try
                ' Selects the seeded equipment link first, because the OT link is made for the
                ' selected equipment.
                Pulsar(BotonId(Grupo(frm, "gb_equipos"), o.UnidadEquipo))
                ' Vincular la OT al equipo y la línea de preciario a la OT.
                Pulsar(Buscar(Of Button)(frm, "bt_vincular_equipo"))
                ' The OT box and the price-line box are both named tb_ot, so each lookup is
                ' limited to its own TableLayoutPanel.
                Buscar(Of TextBox)(Buscar(Of TableLayoutPanel)(frm, "tlp_filtro_ot"), "tb_ot").Text = "(" & ot & ")"
                Pulsar(Buscar(Of Button)(frm, "bt_vincular_ot"))
                Assert.True(dlg.Contiene("Se ha creado el vinculo ot-equipo"), String.Join(" | ", dlg.Textos))
                Assert.Equal(1, Id("SELECT COUNT(*) FROM DodoM_norravex_equipos_ots_produccion WHERE f_eliminar IS NULL AND id_ot=@p0 AND id_unidad_equipo=@p1", ot, o.UnidadEquipo))
                ' Selects the linked OT so the price line is attached to it.
                Pulsar(BotonId(Buscar(Of GroupBox)(frm, "gb_ot_v"), ot))
                Buscar(Of TextBox)(Buscar(Of TableLayoutPanel)(frm, "tlp_filtro_preciario"), "tb_ot").Text = "(" & linea & ")"
                Pulsar(Buscar(Of Button)(frm, "bt_vincular_preciario"))
                Assert.Equal(1, Id("SELECT COUNT(*) FROM DodoM_ots_lineas_preciario WHERE f_eliminar IS NULL AND id_ot=@p0 AND id_preciario=@p1", ot, linea))
                ' La OT eliminada no sale entre las vinculadas; una línea se marca y se desvincula.
                Assert.Single(Todos(Of Button)(Buscar(Of GroupBox)(frm, "gb_ot_v")))
                Pulsar(BotonId(Buscar(Of GroupBox)(frm, "gb_ot_v"), ot))
                Pulsar(BotonId(Buscar(Of GroupBox)(frm, "gb_preciario_v"), linea))
                Pulsar(Buscar(Of Button)(frm, "bt_desvincular_preciario"))
                ' GROUP_CONCAT of the active links must be exactly linea2's id; a leftover link
                ' for linea would add a second value.
                Assert.Equal(linea2.ToString(), Txt("SELECT GROUP_CONCAT(id_preciario) FROM DodoM_ots_lineas_preciario WHERE f_eliminar IS NULL AND id_ot=@p0", ot))
                ' Nueva tarea del equipo, con su tipo, y vínculo con el isométrico.
                Pulsar(Buscar(Of Button)(frm, "bt_tareas_equipo"))
                Buscar(Of TextBox)(frm, "tb_tareas").Text = "Montaje J23"
                Pulsar(Buscar(Of Button)(frm, "bt_anadir_tarea"))
                ' MAX takes the newest matching task, and the type must be the one chosen in the
                ' dialog handler.
                Dim tarea = Id("SELECT MAX(id_tipificado_tarea) FROM DodoM_tipificado_tareas WHERE f_eliminar IS NULL AND id_unidad_equipo=@p0 AND descripcion='Montaje J23' AND id_tarea_tipo=@p1", o.UnidadEquipo, tipoTarea)
                Pulsar(BotonId(Buscar(Of GroupBox)(frm, "gb_listado_tareas"), tarea))
                Buscar(Of TextBox)(Buscar(Of TableLayoutPanel)(frm, "tlp_filtro_iso"), "tb_iso").Text = "(" & o.Iso & ")"
                Pulsar(Buscar(Of Button)(frm, "bt_vincular_iso"))
                Assert.Equal(1, Id("SELECT COUNT(*) FROM DodoM_tipificado_tareas_iso WHERE f_eliminar IS NULL AND id_tipificado_tarea=@p0 AND id_isometrico=@p1", tarea, o.Iso))
                Assert.DoesNotContain(dlg.Textos, Function(t) t.StartsWith("Error"))
            Finally
                frm.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "J71 Resumen de producción"
    ''' <summary>
    ''' Sin avance planificado (tabla vacía) el Excel se genera con avance teórico 0, y las horas
    ''' MOD/MOI son las picadas en los subasuntos de este asunto (empleado sin puesto: directo).
    ''' </summary>
    <Fact>
    Public Sub J71_Resumen_produccion_excel()
        Dim o = NuevaObra(0)
        ' The contract's selection process is set to the subject id before the report reads it.
        Bd.Ejecutar("UPDATE DodoM_contrato_cliente SET id_proceso_seleccion = @p0 WHERE id_contrato_cliente = @p1", o.Asunto, o.Contrato)
        ' Tipo 1 (COLAS, del catálogo): su bloque de la plantilla empieza en la fila 4; la fase de orden 1 va a la columna E.
        Dim equipo = Nuevo("DodoM_norravex_equipos", "cod_equipo, id_tipo_equipo, id_cliente", "COLA" & o.Asunto, 1, 1)
        ' The equipment uses catalogue type 1 and customer 1.
        Dim ue = Nuevo("DodoM_norravex_unidad_equipo", "id_contrato_unidad, id_equipo", o.ContratoUnidad, equipo)
        Dim fase = Nuevo("DodoM_norravex_fases", "cod_fase", "MONTAJE" & o.Asunto)
        Dim faseTipo = Nuevo("DodoM_norravex_fases_tipo_equipo", "id_fase, id_asunto, id_tipo_equipo, orden, peso", fase, o.Asunto, 1, 1, 1)
        Dim aplicada = Nuevo("DodoM_norravex_fases_aplicadas", "id_unidad_equipo, id_fase_tipo_equipo", ue, faseTipo)
        ' Progress of 100 on the only counted phase.
        Bd.Ejecutar("INSERT INTO DodoM_norravex_avances_equipos (id_fase_aplicada, avance, f_avance) VALUES (@p0, 100, NOW())", aplicada)
        ' The OT is created with ot_tnp "Ot" and linked to the equipment link on the next line.
        Dim ot = Nuevo("DodoM_ots", "cod_ot, indice, id_asunto, ot_tnp", "OT" & o.Asunto, 1, o.Asunto, "Ot")
        Bd.Ejecutar("INSERT INTO DodoM_norravex_equipos_ots_produccion (id_ot, id_unidad_equipo) VALUES (@p0, @p1)", ot, ue)
        ' Otro equipo de la unidad, en otra Ot, con su fase aplicada anulada (y su avance vivo): no cuenta en ningún recuento.
        Dim ue2 = Nuevo("DodoM_norravex_unidad_equipo", "id_contrato_unidad, id_equipo", o.ContratoUnidad, Nuevo("DodoM_norravex_equipos", "cod_equipo, id_tipo_equipo, id_cliente", "COLB" & o.Asunto, 1, 1))
        ' The second phase application is cancelled at insert time (f_anular), while its progress
        ' row stays active.
        Dim anulada = Nuevo("DodoM_norravex_fases_aplicadas", "id_unidad_equipo, id_fase_tipo_equipo, f_anular", ue2, faseTipo, Now)
        Bd.Ejecutar("INSERT INTO DodoM_norravex_avances_equipos (id_fase_aplicada, avance, f_avance) VALUES (@p0, 0, NOW())", anulada)
        Bd.Ejecutar("INSERT INTO DodoM_norravex_equipos_ots_produccion (id_ot, id_unidad_equipo) VALUES (@p0, @p1)", Nuevo("DodoM_ots", "cod_ot, indice, id_asunto, ot_tnp", "OT2" & o.Asunto, 1, o.Asunto, "Ot"), ue2)
        ' Una Tnp de la Ot en su última revisión, aceptada (estado 3), con dos filas de horas: 40 + 20 al 100 %.
        Dim rev = Nuevo("DodoM_ots_tnps_valoracion_revision", "id_tnp, num_rev", Nuevo("DodoM_ots_tnps", "id_ot, numero_tnp", ot, 1), 0)
        Bd.Ejecutar("INSERT INTO DodoM_ots_tnps_valoracion_revision_estados (id_tnp_valoracion_revision, id_ot_tnp_t_estado) VALUES (@p0, 3)", rev)
        ' Two hour rows under the accepted revision: 40 + 20 = 60, the value expected at row 208,
        ' column 13.
        Bd.Ejecutar("INSERT INTO DodoM_temporal_horas_tnps (id_tnp_valoracion_revision, horas) VALUES (@p0, 40), (@p0, 20)", rev)
        ' Horas picadas en un subasunto del asunto: 7,5 de un puesto indirecto y 3,25 de un empleado sin puesto.
        Dim subasunto = Nuevo("subasuntos", "subasunto, id_asunto", "SA" & o.Asunto, o.Asunto)
        Dim puestoI = Nuevo("fr_puestos", "d_i", "I")
        ' One new employee per amount: 7.5 hours for the one given an indirect post, and 3.25 for
        ' the one with no post, which counts as direct.
        For Each h In {7.5D, 3.25D}
            Dim emp = Nuevo("empleados", "nombre, apellidos", "J71", "J71EMP" & o.Asunto)
            Dim contrato = Nuevo("historico_contratos", "cod_empleado", emp)
            Dim picaje = Nuevo("historico_picajes", "id_historico_contrato, id_empleado, id_subasunto, f_picaje", contrato, emp, subasunto, Date.Today)
            ' Each punch is hour type 1 on the subsubject of this subject, dated today.
            Bd.Ejecutar("INSERT INTO desglose_picaje (id_historico_picaje, id_tipo_hora, horas) VALUES (@p0, 1, @p1)", picaje, h)
            If h = 7.5D Then Bd.Ejecutar("INSERT INTO excel_empleados_categoria_superior (id_empleado, id_puesto) VALUES (@p0, @p1)", emp, puestoI)
        Next
        ' Tabla temporal global que solo lee este informe: vacía, no hay avance planificado.
        Bd.Ejecutar("DELETE FROM DodoM_tmp_avances_planificados")
        ' The output path is fixed apart from today's date in yyyyMMdd. Deleting it first ensures
        ' the workbook opened below was written by this run.
        Dim salida = "C:\Solvirel_dodom\Resumen_produccion\AvanceParada_Zalreto 2024 " & Now.ToString("yyyyMMdd") & "Rev0.xlsx"
        If IO.File.Exists(salida) Then IO.File.Delete(salida)
        Using dlg As New Dialogos()
            Dim frm As New Resumen_Produccion With {._asunto = o.Asunto, ._auth_id = Usuario, ._id_cliente = "1"}
            frm.Show()
            Try
                Pulsar(Buscar(Of Button)(frm, "bt_imprimir_resumen"))
                Assert.True(dlg.Contiene("Excel generado correctamente"), String.Join(" | ", dlg.Textos))
            Finally
                frm.Close()
            End Try
        End Using
        ' Excel automation opens the generated workbook to read single cells; Close and Quit at
        ' the end release it.
        Dim xl As New Microsoft.Office.Interop.Excel.Application()
        Dim libro = xl.Workbooks.Open(salida)
        Dim hoja As Microsoft.Office.Interop.Excel.Worksheet = libro.Worksheets("RESUMEN")
        ' Row 4 and row 8 of column 5, and row 4 of column 6, must each read '1/1. Counting COLB's
        ' cancelled phase would change these values.
        Assert.Equal("'1/1", Convert.ToString(hoja.Cells(4, 5).Value))
        Assert.Equal("'1/1", Convert.ToString(hoja.Cells(8, 5).Value))
        Assert.Equal("'1/1", Convert.ToString(hoja.Cells(4, 6).Value))
        ' 60 is the 40 + 20 hours of the accepted revision; row 210 of the same column stays 0.
        Assert.Equal(60D, Convert.ToDecimal(hoja.Cells(208, 13).Value))
        Assert.Equal(0D, Convert.ToDecimal(hoja.Cells(210, 13).Value))
        ' MOD (directas) en la columna 13 y MOI (indirectas) en la 18, filas 200 y 204.
        For Each fila In {200, 204}
            Assert.Equal(3.25D, Convert.ToDecimal(hoja.Cells(fila, 13).Value))
            Assert.Equal(7.5D, Convert.ToDecimal(hoja.Cells(fila, 18).Value))
        Next
        ' Row 217, column 15 stays 0 because the planned-progress table was emptied before the
        ' report ran.
        Assert.Equal(0D, Convert.ToDecimal(hoja.Cells(217, 15).Value))
        ' Closes without saving, so the checked workbook is left unchanged.
        libro.Close(False)
        xl.Quit()
    End Sub
#End Region

#Region "J72 Datos del isométrico"
    ''' <summary>
    ''' Opens isometric management limited to the seeded contract unit, with the four access keys
    ''' that these tests use.
    ''' </summary>
    Private Shared Function AbrirGestionIsometricos(o As Obra) As Gestion_Isometricos
        Dim frm As New Gestion_Isometricos(o.Asunto.ToString(), Usuario, "1") With {.id_contrato_unidad = o.ContratoUnidad,
            ._permisos = New ArrayList From {"acceso_form_clonar_isometrico", "acceso_form_historial_revisiones_isometrico", "acceso_form_trasmital_isometricos", "acceso_form_visor"}}
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    <Fact>
    Public Sub J72_Datos_del_isometrico_ubicacion_caracteristica_nombre_y_welding()
        Dim o = NuevaObra(0)
        ' A second unit on the same contract, used as the target of the location change.
        Dim u2 = Nuevo("DodoM_norravex_unidad", "cod_unidad, n_unidad", "V" & o.Asunto, 2)
        Dim cu2 = Nuevo("DodoM_norravex_contrato_unidad", "id_unidad, id_contrato_cliente", u2, o.Contrato)
        ' Starts the isometric inside the welding book, so removing it later has a visible effect
        ' (1 to 0).
        Bd.Ejecutar("UPDATE gstpr_wm_isometricos SET is_welding_book = 1 WHERE id_isometrico = @p0", o.Iso)
        ' The diameter characteristic is later compared with this row's id, stored as text.
        Dim diametro = Nuevo("gstpr_iso_diametros", "diametro_pulgadas, cod, diametro_centesimal", "2", "2 J23", 2)
        Dim subasunto = Nuevo("subasuntos", "id_asunto, nombre_subasunto", o.Asunto, "Zona Sur " & o.Asunto)
        Using dlg As New Dialogos()
            Dim frm = AbrirGestionIsometricos(o)
            Try
                Dim gbIso = Grupo(frm, "gb_isometricos_iso")
                Pulsar(BotonId(gbIso, o.Iso))
                ' Doble clic en la cabecera de la tabla de datos: no hace nada.
                Invocar(frm, "marcar_isometricos_desde_dgw", Buscar(Of DataGridView)(frm, "dtg_datos_isometrico"), New DataGridViewCellEventArgs(0, -1))
                ' Ubicación: unidad del contrato.
                Pulsar(Buscar(Of Button)(frm, "bt_unidad"))
                ' After bt_unidad the location panel lists contract units, and after bt_subasunto
                ' it lists subsubjects. Each button is found by that id.
                Pulsar(BotonId(Grupo(frm, "gb_seleccionar_ubicación"), cu2))
                Pulsar(Buscar(Of Button)(frm, "bt_guardar_ubicacion"))
                Assert.Equal(cu2, Id("SELECT id_contrato_unidad FROM gstpr_wm_isometricos WHERE id_isometrico=@p0", o.Iso))
                ' Ubicación: subasunto del asunto.
                Pulsar(Buscar(Of Button)(frm, "bt_subasunto"))
                Pulsar(BotonId(Grupo(frm, "gb_seleccionar_ubicación"), subasunto))
                Pulsar(Buscar(Of Button)(frm, "bt_guardar_ubicacion"))
                Assert.Equal(subasunto, Id("SELECT id_subasunto FROM gstpr_wm_isometricos WHERE id_isometrico=@p0", o.Iso))
                ' Característica diámetro (catálogo id 2).
                Pulsar(BotonId(Grupo(frm, "gb_configurar"), 2))
                ' The value button is the diameter row's id, inside gb_valores, once
                ' characteristic 2 is pressed.
                Pulsar(BotonId(Grupo(frm, "gb_valores"), diametro))
                Pulsar(Buscar(Of Button)(frm, "bt_guardar_valores"))
                Assert.Equal(diametro.ToString(), Txt("SELECT diametro FROM gstpr_wm_datos_caracteristicas_isometrico_generales WHERE f_eliminar IS NULL AND id_isometrico=@p0", o.Iso))
                ' Cambiar nombre y sacar de welding book.
                dlg.Entradas.Enqueue("ISO-N-" & o.Asunto)
                ' The queued name is typed into the input box the rename raises, and the timer
                ' accepts it with OK.
                Pulsar(Buscar(Of Button)(frm, "bt_cambiar_nombre"))
                Assert.Equal("ISO-N-" & o.Asunto, Txt("SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE id_isometrico=@p0", o.Iso))
                Pulsar(Buscar(Of Button)(frm, "bt_sacar_weldingbook"))
                ' is_welding_book goes from 1 to 0.
                Assert.Equal(0, Id("SELECT is_welding_book FROM gstpr_wm_isometricos WHERE id_isometrico=@p0", o.Iso))
                Assert.DoesNotContain(dlg.Textos, Function(t) t.StartsWith("Error") OrElse t.StartsWith("Excepcion"))
            Finally
                frm.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "J73 Planos del isométrico e historial de revisiones (SFTP)"
    ''' <summary>
    ''' Writes a small PDF-shaped text file under a fresh GUID in the temp folder. The embedded text
    ''' gives each file distinct content, so a download can be compared exactly with its source.
    ''' </summary>
    Private Shared Function PdfDePrueba(texto As String) As String
        Dim ruta = IO.Path.Combine(IO.Path.GetTempPath(), "j23_" & Guid.NewGuid().ToString("N") & ".pdf")
        IO.File.WriteAllText(ruta, "%PDF-1.4" & vbLf & "% " & texto & vbLf & "%%EOF" & vbLf)
        Return ruta
    End Function

    ''' <summary>
    ''' Connects through SSH.NET with the host, port, user and password from appSettings, and
    ''' reports whether the remote path exists. Using disposes the client even when Connect or
    ''' Exists throws.
    ''' </summary>
    Private Shared Function ExisteEnSftp(rutaRemota As String) As Boolean
        Dim ajustes = Configuration.ConfigurationManager.AppSettings
        ' CInt fails if SFTP_PORT is missing or not a number.
        Using sftp As New Renci.SshNet.SftpClient(ajustes("SFTP_HOST"), CInt(ajustes("SFTP_PORT")), ajustes("SFTP_USER"), ajustes("SFTP_PASS"))
            sftp.Connect()
            Return sftp.Exists(rutaRemota)
        End Using
    End Function

    <Fact>
    Public Sub J73_Plano_del_isometrico_subido_por_sftp_y_visto_desde_el_historial()
        Dim o = NuevaObra(0)
        Dim revision = Nuevo("gstpr_wm_revision_isometrico", "id_isometrico, revision, id_asunto", o.Iso, "0", o.Asunto)
        Dim pdf = PdfDePrueba("plano " & o.CodIso)
        ' Lo que hace subir_documento_isometrico tras elegir el fichero en el diálogo.
        Dim gestor As New GestorDocumental(o.Asunto.ToString(), Usuario, "1", "49")
        ' The last GestorDocumental argument selects the document type: 49 here for plans, and 90
        ' below for the hatched copy. The positive upload id must then appear in the revision link
        ' table and as isometricos/<id>.pdf on the server.
        Dim idUpload = gestor.subir_documento_archivo(pdf, New Hashtable From {{"id_revision", revision.ToString()}}, 1)
        Assert.True(idUpload > 0)
        Assert.Equal(idUpload, Id("SELECT id_upload FROM wm_uploads_revision_isometrico WHERE id_revision=@p0", revision))
        Assert.True(ExisteEnSftp("isometricos/" & idUpload & ".pdf"))
        ' Con «Ver trameado» marcado sube el tipo 90: su carpeta y su propio vínculo con la revisión.
        Dim trameado = PdfDePrueba("plano trameado " & o.CodIso)
        ' Type 90 writes to its own link table and to the isometricos_trameados folder.
        Dim idTrameado = New GestorDocumental(o.Asunto.ToString(), Usuario, "1", "90").subir_documento_archivo(trameado, New Hashtable From {{"id_revision", revision.ToString()}}, 1)
        Assert.Equal(idTrameado, Id("SELECT id_upload FROM wm_uploads_revision_isometrico_trameado WHERE id_revision=@p0", revision))
        Assert.True(ExisteEnSftp("isometricos_trameados/" & idTrameado & ".pdf"))
        ' Downloads land in this fixed folder as <upload id>.pdf. The plain file is deleted first,
        ' so the existence check below proves a fresh download.
        Dim descargado = IO.Path.Combine("C:\Gestor_Documental\Descargas\", idUpload & ".pdf")
        Dim descargadoTrameado = IO.Path.Combine("C:\Gestor_Documental\Descargas\", idTrameado & ".pdf")
        If IO.File.Exists(descargado) Then IO.File.Delete(descargado)
        ' Una descarga anterior más larga con el mismo nombre: la nueva la sustituye entera.
        IO.Directory.CreateDirectory("C:\Gestor_Documental\Descargas\")
        ' 500 'x' characters, longer than the small PDF. A download that did not truncate the file
        ' would leave trailing x's and fail the equality check.
        IO.File.WriteAllText(descargadoTrameado, New String("x"c, 500))
        ' D2, otro isométrico en revisión 0 con su plano.
        Dim iso2 = Nuevo("gstpr_wm_isometricos", "id_asunto, cod_isometrico, id_contrato_unidad", o.Asunto, "D2-" & o.Asunto, o.ContratoUnidad)
        Dim pdf2 = PdfDePrueba("plano D2-" & o.Asunto)
        ' The second isometric's revision 0 is created inline, and its id is passed as the link.
        Dim idUpload2 = gestor.subir_documento_archivo(pdf2, New Hashtable From {{"id_revision", Nuevo("gstpr_wm_revision_isometrico", "id_isometrico, revision, id_asunto", iso2, "0", o.Asunto).ToString()}}, 1)
        Using dlg As New Dialogos()
            Dim frm = AbrirGestionIsometricos(o)
            Try
                Pulsar(BotonId(Grupo(frm, "gb_isometricos_iso"), o.Iso))
                Pulsar(Buscar(Of Button)(frm, "bt_revision"))
                ' La revisión 0 se guarda de nuevo como 0 con el plano corregido: su historial sigue abriendo el plano.
                Buscar(Of TextBox)(frm, "tb_revision").Text = "0"
                Buscar(Of TextBox)(frm, "tb_plano").Text = "PL-CORREGIDO"
                Pulsar(Buscar(Of Button)(frm, "bt_guardar_ubicacion"))
                Pulsar(Buscar(Of Button)(frm, "bt_historico_revisiones"))
                ' The history opens as a separate form; Single finds it among the open forms.
                Dim hist = Application.OpenForms.OfType(Of Historial_revisiones_isometrico)().Single()
                Dim dtg = Buscar(Of DataGridView)(hist, "dtg_revisiones_isometrico")
                dtg.ClearSelection()
                dtg.Rows(0).Selected = True
                Pulsar(Buscar(Of Button)(hist, "bt_ver_documento"))
                Assert.True(IO.File.Exists(descargado), String.Join(" | ", dlg.Textos))
                ' The downloaded content must equal the uploaded file exactly.
                Assert.Equal(IO.File.ReadAllText(pdf), IO.File.ReadAllText(descargado))
                ' Checking ck_trameado switches Ver to the hatched copy of the same revision.
                Buscar(Of CheckBox)(hist, "ck_trameado").Checked = True
                Pulsar(Buscar(Of Button)(hist, "bt_ver_documento"))
                Assert.Equal(IO.File.ReadAllText(trameado), IO.File.ReadAllText(descargadoTrameado))
                hist.Close()
                ' Revisión 1 para los dos a la vez: cada plano queda en la fila «Rev.- 0» de su propio historial.
                Pulsar(BotonId(Grupo(frm, "gb_isometricos_iso"), iso2))
                Buscar(Of TextBox)(frm, "tb_revision").Text = "1"
                Pulsar(Buscar(Of Button)(frm, "bt_guardar_ubicacion"))
                ' La revisión 1 no tiene plano hasta que se suba uno: «Ver» no abre el de la 0.
                If IO.File.Exists(descargado) Then IO.File.Delete(descargado)
                Pulsar(Buscar(Of Button)(frm, "bt_ver_documento"))
                Assert.False(IO.File.Exists(descargado), String.Join(" | ", dlg.Textos))
                ' Last() ties the message to this press. The wording differs from the history
                ' screen's message checked below, and both are matched exactly.
                Assert.Equal("No hay documentación vinculada.", dlg.Textos.Last())
                ' Each tuple is (isometric id, uploaded source file, expected download path);
                ' iso2's path uses its own upload id.
                For Each par In {(o.Iso, pdf, descargado), (iso2, pdf2, IO.Path.Combine("C:\Gestor_Documental\Descargas\", idUpload2 & ".pdf"))}
                    If IO.File.Exists(par.Item3) Then IO.File.Delete(par.Item3)
                    Dim h As New Historial_revisiones_isometrico With {._asunto = o.Asunto, ._auth_id = Usuario, ._id_cliente = "1", .id_isometrico = par.Item1}
                    h.Show()
                    Dim dtgH = Buscar(Of DataGridView)(h, "dtg_revisiones_isometrico")
                    ' Ni su fila «Rev.- 1»; la «Rev.- 0» sigue abriendo el suyo.
                    dtgH.ClearSelection()
                    ' Single fails unless the history shows exactly one "Rev.- 1" row.
                    dtgH.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("revision").Value) = "Rev.- 1").Selected = True
                    Pulsar(Buscar(Of Button)(h, "bt_ver_documento"))
                    Assert.False(IO.File.Exists(par.Item3), String.Join(" | ", dlg.Textos))
                    Assert.Equal("No hay documentacion vinculada", dlg.Textos.Last())
                    dtgH.ClearSelection()
                    dtgH.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("revision").Value) = "Rev.- 0").Selected = True
                    Pulsar(Buscar(Of Button)(h, "bt_ver_documento"))
                    Assert.Equal(IO.File.ReadAllText(par.Item2), IO.File.ReadAllText(par.Item3))
                    h.Close()
                Next
            Finally
                frm.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "J74 Spools (tramos)"
    <Fact>
    Public Sub J74_Spools_alta_uniones_fecha_de_etapa_y_orden()
        Dim o = NuevaObra(2)
        Using dlg As New Dialogos()
            ' id_isometrico_ (with the trailing underscore) is the form member that receives the
            ' isometric.
            Dim frm As New Gestion_Tramos(o.Asunto.ToString(), Usuario, "1") With {.id_isometrico_ = o.Iso}
            frm.Show()
            Try
                ' Lo que lanza Intro/salir en el cuadro del isométrico.
                Invocar(frm, "crear_tlp_formulario", o.Iso)
                Dim gbTramos = Grupo(frm, "gb_tramos")
                Buscar(Of TextBox)(gbTramos, "tb_buscar").Text = "SP01"
                ' The add button is the first button in the TableLayoutPanel tagged "MAS" inside
                ' gb_tramos. The spool code comes from the text typed in tb_buscar.
                Pulsar(Todos(Of Button)(Todos(Of TableLayoutPanel)(gbTramos).First(Function(t) Convert.ToString(t.Tag) = "MAS")).First())
                Dim tramo = Id("SELECT id_tramo FROM gstpr_wm_tramos WHERE f_eliminar IS NULL AND id_isometrico=@p0 AND cod_tramo='SP01'", o.Iso)
                ' Asignar las uniones al spool.
                Pulsar(BotonId(Grupo(frm, "gb_tramos"), tramo))
                ' The spool is pressed first, then each union, and bt_asignar applies that
                ' selection.
                For Each u In o.Uniones
                    Pulsar(BotonId(Grupo(frm, "gb_uniones"), u))
                Next
                Pulsar(Buscar(Of Button)(frm, "bt_asignar"))
                For Each u In o.Uniones
                    Assert.Equal(tramo, Id("SELECT id_tramo FROM gstpr_wm_uniones WHERE id_union=@p0", u))
                Next
                ' Fecha de la etapa 15 (prefabricación) para el spool elegido.
                Buscar(Of DateTimePicker)(Grupo(frm, "gb_estados"), "dtp_fecha").Value = New Date(2024, 5, 6)
                ' Stage buttons carry their stage id in AccessibleName, so "15" finds the stage
                ' regardless of its caption.
                Pulsar(Todos(Of Button)(Grupo(frm, "gb_estados")).First(Function(b) b.AccessibleName = "15"))
                ' The stored date is formatted as yyyy-MM-dd, so the comparison ignores time of
                ' day and culture.
                Assert.Equal("2024-05-06", Convert.ToDateTime(Bd.Escalar("SELECT f_etapa FROM DodoM_tramos_fechas_datos WHERE f_eliminar IS NULL AND id_tramo=@p0 AND id_etapa_produccion=15", tramo)).ToString("yyyy-MM-dd"))
                ' Clic derecho en la etapa: borra la fecha del spool (tras confirmarlo).
                Invocar(Todos(Of Button)(Grupo(frm, "gb_estados")).First(Function(b) b.AccessibleName = "15"), "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
                ' The right-button OnMouseUp was invoked directly, and its confirmation got the
                ' default Yes. COUNT(*) returns a 64-bit value, hence 0L and CLng.
                Assert.Equal(0L, CLng(Bd.Escalar("SELECT COUNT(*) FROM DodoM_tramos_fechas_datos WHERE f_eliminar IS NULL AND id_tramo=@p0", tramo)))
                ' Unión de conexión del spool (el esquema la dibuja) y orden del spool.
                For Each u In o.Uniones.Skip(1)
                    ' The unions are still marked from the assignment. Pressing all but the first
                    ' again leaves only Uniones(0) marked, which is the connection union expected
                    ' below.
                    Pulsar(BotonId(Grupo(frm, "gb_uniones"), u))
                Next
                ' Button1 is the control that saves the connection union of the selected spool.
                Pulsar(Buscar(Of Button)(frm, "Button1"))
                Assert.Equal(o.Uniones(0), Id("SELECT id_union_conexion FROM gstpr_wm_datos_caracteristicas_tramo_generales WHERE f_eliminar IS NULL AND id_tramo=@p0", tramo))
                Pulsar(Buscar(Of Button)(frm, "bt_cambiar_orden"))
                ' The schema panel must contain a button named with the spool id.
                Assert.NotNull(Buscar(Of Button)(Grupo(frm, "gb_esquema_tramo"), tramo.ToString()))
                ' At least two success messages are required across the steps above; a single one
                ' would mean a step did not complete.
                Assert.True(dlg.Textos.Where(Function(t) t = "El proceso ha concluido correctamente.").Count() >= 2, String.Join(" | ", dlg.Textos))
                Assert.DoesNotContain(dlg.Textos, Function(t) t.StartsWith("Error") OrElse t.StartsWith("Excepcion"))
            Finally
                frm.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "J75 Datos de la unión"
    ''' <summary>
    ''' Opens union management on the seeded isometric with the configurator permission.
    ''' </summary>
    Private Shared Function AbrirGestionUniones(o As Obra) As Gestion_Uniones
        Dim frm As New Gestion_Uniones(o.Asunto.ToString(), Usuario, "1") With {.id_isometrico = o.Iso,
            ._permisos = New ArrayList From {"acceso_form_configurador_uniones"}}
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    <Fact>
    Public Sub J75_Datos_de_la_union_caracteristicas_copiar_pegar_nombre_y_produccion()
        Dim o = NuevaObra(2)
        Dim tipo = Nuevo("gstpr_iso_tipo_union", "tipo_union, cod", "SOLDADA J23", "SW")
        ' Only the second union is in production; bt_sacar_produccion later clears that flag.
        Bd.Ejecutar("UPDATE gstpr_wm_uniones SET is_produccion = 1 WHERE id_union = @p0", o.Uniones(1))
        Using dlg As New Dialogos()
            Dim frm = AbrirGestionUniones(o)
            Try
                Dim gbU = Grupo(frm, "gb_uniones_uni")
                ' Tipo de unión (característica 18) y peso (texto, 27) de la primera unión.
                Pulsar(BotonId(gbU, o.Uniones(0)))
                ' The first union is marked, then the characteristic, then the value button;
                ' bt_guardar_valores writes to the marked union.
                Pulsar(BotonId(Grupo(frm, "gb_configurar_uniones"), 18))
                Pulsar(BotonId(Grupo(frm, "gb_valores"), tipo))
                Pulsar(Buscar(Of Button)(frm, "bt_guardar_valores"))
                Assert.Equal(tipo, Id("SELECT tipo_union FROM gstpr_wm_datos_caracteristicas_union_generales WHERE f_eliminar IS NULL AND id_union=@p0", o.Uniones(0)))
                Pulsar(BotonId(Grupo(frm, "gb_configurar_uniones"), 27))
                ' Weight is a free-text characteristic, so its value is typed into tb_valor
                ' instead of picked from buttons.
                Buscar(Of TextBox)(Grupo(frm, "gb_valores"), "tb_valor").Text = "12"
                Pulsar(Buscar(Of Button)(frm, "bt_guardar_valores"))
                Assert.Equal(12D, Convert.ToDecimal(Bd.Escalar("SELECT peso FROM gstpr_wm_datos_caracteristicas_union_generales WHERE f_eliminar IS NULL AND id_union=@p0", o.Uniones(0))))
                ' Copiar la primera y pegar en la segunda.
                Pulsar(Buscar(Of Button)(frm, "bt_copiar"))
                ' After copying, pressing the first union again unmarks it and marking the second
                ' makes that the only paste target.
                Pulsar(BotonId(gbU, o.Uniones(0)))
                Pulsar(BotonId(gbU, o.Uniones(1)))
                Pulsar(Buscar(Of Button)(frm, "bt_pegar"))
                Assert.Equal(tipo, Id("SELECT tipo_union FROM gstpr_wm_datos_caracteristicas_union_generales WHERE f_eliminar IS NULL AND id_union=@p0", o.Uniones(1)))
                ' Sacar de producción y cambiar nombre (una sola unión marcada).
                Pulsar(Buscar(Of Button)(frm, "bt_sacar_produccion"))
                Assert.Equal(0, Id("SELECT is_produccion FROM gstpr_wm_uniones WHERE id_union=@p0", o.Uniones(1)))
                dlg.Entradas.Enqueue("U2-N")
                Pulsar(Buscar(Of Button)(frm, "bt_cambiar_nombre"))
                Assert.Equal("U2-N", Txt("SELECT cod_union FROM gstpr_wm_uniones WHERE id_union=@p0", o.Uniones(1)))
                ' Doble clic en la tabla de datos: en la cabecera no hace nada; en la fila de la primera unión la marca en la lista.
                BotonId(gbU, o.Uniones(0)).AccessibleDescription = "0"
                Dim dgvU = Todos(Of DataGridView)(frm).First(Function(g) g.Name = "dtg_datos_union")
                ' The row index is found through the id_union cell, so the test does not rely on
                ' row order.
                Dim filaU = dgvU.Rows.Cast(Of DataGridViewRow)().First(Function(r) Convert.ToInt32(r.Cells("id_union").Value) = o.Uniones(0)).Index
                ' AccessibleDescription was reset to "0" just before, so the "1" asserted
                ' afterwards can only come from the double click on the data row. The header call
                ' (row -1) must leave it unchanged.
                Invocar(frm, "marcar_uniones_desde_dgw", dgvU, New DataGridViewCellEventArgs(0, -1))
                Invocar(frm, "marcar_uniones_desde_dgw", dgvU, New DataGridViewCellEventArgs(0, filaU))
                Assert.Equal("1", BotonId(gbU, o.Uniones(0)).AccessibleDescription)
                Assert.DoesNotContain(dlg.Textos, Function(t) t.StartsWith("Error") OrElse t.StartsWith("Excepcion") OrElse t.StartsWith("Se ha producido"))
            Finally
                frm.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "J76 Configurador de uniones, coladas y certificados"
    <Fact>
    Public Sub J76_Configuracion_de_la_union_y_certificado_de_colada()
        ' One union is enough for the configuration steps.
        Dim o = NuevaObra(1)
        Dim pieza = Nuevo("gstpr_prod_list_tipos_piezas", "tipo_pieza", "CODO J23")
        Dim diametro = Nuevo("gstpr_iso_diametros", "diametro_pulgadas, cod, diametro_centesimal", "2", "2 J23", 2)
        ' Two filler materials exist. The second is the one written to the union, so the combo
        ' must select it rather than the first.
        Nuevo("gstpr_calidad_material_base", "material_base, materialbase_aporte", "E7018 J76", "material_aporte")
        Dim aporte = Nuevo("gstpr_calidad_material_base", "material_base, materialbase_aporte", "ER70S J76", "material_aporte")
        Using dlg As New Dialogos()
            Dim frm As New Configurador_uniones(o.Asunto.ToString(), Usuario, "1") With {.id_isometrico = o.Iso}
            frm.Show()
            Try
                Pulsar(BotonId(Grupo(frm, "gb_uniones"), o.Uniones(0)))
                ' Elemento 1 como lo dejan los botones de elemento y diámetro.
                Dim elem1 = Buscar(Of TableLayoutPanel)(frm, "tlp_elemento1")
                ' The texts copy what the element and diameter buttons leave in the boxes: "(id)
                ' name" and "(id)".
                Buscar(Of TextBox)(elem1, "tb_elemento").Text = "(" & pieza & ") CODO J23"
                Buscar(Of TextBox)(elem1, "tb_diametro").Text = "(" & diametro & ")"
                Pulsar(Buscar(Of Button)(frm, "bt_guardar"))
                ' Waits for either the success or the failure message, so a failed save ends the
                ' wait early and the id checks report it.
                Esperar(Function() dlg.Contiene("Proceso realizado") OrElse dlg.Contiene("No se ha podido"))
                Assert.Equal(pieza, Id("SELECT id_elemento1 FROM gstpr_wm_datos_caracteristicas_union_configuracion WHERE f_eliminar IS NULL AND id_union=@p0", o.Uniones(0)))
                Assert.Equal(diametro, Id("SELECT id_diametro1 FROM gstpr_wm_datos_caracteristicas_union_configuracion WHERE f_eliminar IS NULL AND id_union=@p0", o.Uniones(0)))
                ' Al volver a abrir la unión (solo tiene el elemento 1), el combo muestra su material de aporte.
                Bd.Ejecutar("UPDATE gstpr_wm_datos_caracteristicas_union_configuracion SET id_material_base=@p0 WHERE f_eliminar IS NULL AND id_union=@p1", aporte, o.Uniones(0))
                ' id_material_base was set directly in the database, so reopening the union makes
                ' the form reload its configuration.
                Pulsar(BotonId(Grupo(frm, "gb_uniones"), o.Uniones(0)))
                Assert.Equal(aporte, Convert.ToInt32(Buscar(Of ComboBox)(frm, "cb_material_aporte").SelectedValue))
                ' Certificado nuevo con su botón (el código se pide con InputBox): queda elegido en su buscador.
                dlg.Entradas.Enqueue("CERT-" & o.Asunto)
                ' The new certificate's code is the queued input-box entry.
                Pulsar(Buscar(Of Button)(frm, "bt_añadir_certificado"))
                Dim certificado = Id("SELECT id_certificado_colada FROM gstpr_wm_certificados_coladas WHERE cod_certificado_colada=@p0 AND id_asunto=@p1", "CERT-" & o.Asunto, o.Asunto)
                Assert.Equal("(" & certificado & ") CERT-" & o.Asunto, Buscar(Of TextBox)(frm, "tb_certificado").Text)
                ' Su documento: lo que hace subir_documento_certificado_colada tras el diálogo, y verlo.
                Dim idUpload = New GestorDocumental(o.Asunto.ToString(), Usuario, "1", "98").subir_documento_archivo(PdfDePrueba("certificado"), New Hashtable From {{"id_certificado_colada", certificado}}, 1)
                ' Type 98, linked by certificate id. The upload must appear in the certificate
                ' link table and in the certificados_coladas folder.
                Assert.Equal(idUpload, Id("SELECT id_upload FROM wm_uploads_certificados_coladas WHERE id_certificado_colada=@p0", certificado))
                Assert.True(ExisteEnSftp("certificados_coladas/" & idUpload & ".pdf"))
                Dim descargado = IO.Path.Combine("C:\Gestor_Documental\Descargas\", idUpload & ".pdf")
                If IO.File.Exists(descargado) Then IO.File.Delete(descargado)
                Pulsar(Buscar(Of Button)(frm, "bt_ver_certificado"))
                Assert.True(IO.File.Exists(descargado), String.Join(" | ", dlg.Textos))
                ' Colada nueva, ligada al certificado elegido, que queda elegida en su buscador.
                Buscar(Of TextBox)(frm, "tb_num_colada").Text = "COL-" & o.Asunto
                ' The new heat number is linked to the certificate shown in tb_certificado at that
                ' moment.
                Pulsar(Buscar(Of Button)(frm, "bt_añadir_colada"))
                Dim colada = Id("SELECT id_colada FROM gstpr_wm_colada WHERE cod_colada=@p0 AND id_certificado_colada=@p1", "COL-" & o.Asunto, certificado)
                Assert.Equal("(" & colada & ") COL-" & o.Asunto, Buscar(Of TextBox)(frm, "tb_colada").Text)
                ' The certificate box keeps its value after the heat number is added.
                Assert.Equal("(" & certificado & ") CERT-" & o.Asunto, Buscar(Of TextBox)(frm, "tb_certificado").Text)
            Finally
                frm.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "J77 Clonar las uniones de un isométrico"
    ''' <summary>
    ''' Raises the TextBox's protected OnKeyDown with Enter, as a key press would, then pumps
    ''' messages.
    ''' </summary>
    Private Shared Sub Intro(tb As TextBox)
        tb.GetType().GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(tb, {New KeyEventArgs(Keys.Enter)})
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub J77_Clonar_isometrico_copia_uniones_y_caracteristicas()
        Dim o = NuevaObra(2)
        Dim destino = Nuevo("gstpr_wm_isometricos", "id_asunto, cod_isometrico, id_contrato_unidad", o.Asunto, "ISO-D-" & o.Asunto, o.ContratoUnidad)
        ' E: su única unión, W02, está anulada.
        Dim isoE = Nuevo("gstpr_wm_isometricos", "id_asunto, cod_isometrico, id_contrato_unidad", o.Asunto, "ISO-E-" & o.Asunto, o.ContratoUnidad)
        ' E's only union, W02, is cancelled at insert time.
        Bd.Ejecutar("INSERT INTO gstpr_wm_uniones (id_isometrico, cod_union, f_anular) VALUES (@p0, 'W02', NOW())", isoE)
        ' El origen tiene otra U2, y U1 una segunda fila de características activa.
        Dim otraU2 = Nuevo("gstpr_wm_uniones", "id_isometrico, cod_union", o.Iso, "U2")
        ' Adds a second U2 to the source. The INSERT…SELECT gives that union one active
        ' characteristics row and gives U1 a second active one, copying each union's own id and
        ' isometric.
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, id_isometrico, tipo_union, cod_especificacion) SELECT id_union, id_isometrico, 1, @p1 FROM gstpr_wm_uniones WHERE id_union IN (@p0, @p2)", otraU2, o.Asunto, o.Uniones(0))
        Using dlg As New Dialogos()
            Dim frm As New Clonar_isometrico(o.Asunto.ToString(), Usuario, "1")
            frm.Show()
            Try
                ' Sin origen cargado, clonar avisa del error.
                Buscar(Of TextBox)(Grupo(frm, "gb_isometrico_destino"), "tb_iso").Text = "(" & destino & ")"
                ' The destination is set but the source box is empty, so cloning must fail with
                ' the error box that Esperar waits for.
                Pulsar(Buscar(Of Button)(frm, "bt_clonar"))
                Esperar(Function() dlg.Contiene("Se ha producido un error durante el proceso"))
                Dim tbOrigen = Buscar(Of TextBox)(Grupo(frm, "gb_isometrico_origen"), "tb_iso")
                ' Primero E (sin uniones vivas), después el origen de verdad.
                tbOrigen.Text = "(" & isoE & ")"
                Intro(tbOrigen)
                ' Zero rows: W02 is cancelled, so E has no live unions.
                Assert.Equal(0, Buscar(Of DataGridView)(frm, "dtg_datos_origen").Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow))
                tbOrigen.Text = "(" & o.Iso & ")"
                Intro(tbOrigen)
                ' Three rows (U1, U2 and the extra U2). U1's second characteristics row must not
                ' make it appear twice.
                Assert.Equal(3, Buscar(Of DataGridView)(frm, "dtg_datos_origen").Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow))
                Buscar(Of TextBox)(Grupo(frm, "gb_isometrico_destino"), "tb_iso").Text = "(" & destino & ")"
                Pulsar(Buscar(Of Button)(frm, "bt_clonar"))
                Esperar(Function() dlg.Contiene("Proceso realizado"))
                ' Sorted codes joined by commas; the duplicate U2 appears twice.
                Assert.Equal("U1,U2,U2", Txt("SELECT GROUP_CONCAT(cod_union ORDER BY cod_union) FROM gstpr_wm_uniones WHERE f_eliminar IS NULL AND id_isometrico=@p0", destino))
                ' Each of the three clones needs an active characteristics row with type 1 and the
                ' subject's specification, plus a state row. The extra U2 had no state row in the
                ' source, so its clone's state row must come from the cloning itself.
                Assert.Equal(3, Id("SELECT COUNT(*) FROM gstpr_wm_uniones u JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union=u.id_union AND g.f_eliminar IS NULL " &
                                  "JOIN gstpr_wm_datos_estados_union e ON e.id_union=u.id_union WHERE u.id_isometrico=@p0 AND g.tipo_union=1 AND g.cod_especificacion=@p1", destino, o.Asunto))
                ' Un destino que ya tiene uniones se rechaza.
                Pulsar(Buscar(Of Button)(frm, "bt_clonar"))
                ' The same destination now holds three unions, so a second clone must be refused.
                Esperar(Function() dlg.Contiene("El isometrico de destino no puede tener uniones"))
                ' Still three: the refusal added nothing.
                Assert.Equal(3, Id("SELECT COUNT(*) FROM gstpr_wm_uniones WHERE f_eliminar IS NULL AND id_isometrico=@p0", destino))
            Finally
                frm.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "J78 Planos recibidos por correo (transmittal)"
    <Fact>
    Public Sub J78_Trasmital_registra_isometrico_nuevo_y_revision_nueva()
        Dim o = NuevaObra(0)
        ' Revision 0 of the seeded isometric; a newer revision arriving by mail updates this row.
        Dim revision0 = Nuevo("gstpr_wm_revision_isometrico", "id_isometrico, revision, id_asunto", o.Iso, "0", o.Asunto)
        ' C: otro asunto tiene un isométrico con el mismo código (dado de alta antes) en revisión 7.
        Dim codC = "C-" & o.Asunto
        ' The other subject's id is 100000 higher, in 1000000..1099998, outside every value
        ' NuevaObra can pick.
        Dim otroIso = Nuevo("gstpr_wm_isometricos", "id_asunto, cod_isometrico", o.Asunto + 100000, codC)
        Nuevo("gstpr_wm_revision_isometrico", "id_isometrico, revision, id_asunto", otroIso, "7", o.Asunto + 100000)
        Dim isoC = Nuevo("gstpr_wm_isometricos", "id_asunto, cod_isometrico, id_contrato_unidad", o.Asunto, codC, o.ContratoUnidad)
        Nuevo("gstpr_wm_revision_isometrico", "id_isometrico, revision, id_asunto", isoC, "1", o.Asunto)
        ' Ficheros ya descargados del correo (Panel_descargas, POP3), con su upload.
        Dim cuenta = Nuevo("DodoM_mail_configuracion_descarga", "id_asunto, cuenta_mail_solvirel, id_tipo_fichero", o.Asunto, "planos@jalnovio.local", 49)
        ' A downloaded mail under the account, with document type 49.
        Dim correo = Nuevo("DodoM_mail_uids_email_descargados", "id_cuenta_mail_solvirel, cod_list_uid", cuenta, "UID-" & o.Asunto)
        Dim nuevoIso = "NEW" & o.Asunto
        ' Files are named <isometric code>-R<revision>.pdf. NEW<subject>-R1 names an unknown
        ' isometric, and <CodIso>-R2 names a new revision of the seeded one.
        Dim upNuevo = Nuevo("uploads", "nombre_fichero, extension, id_tipo_fichero", nuevoIso & "-R1.pdf", "pdf", 49)
        Dim upRev = Nuevo("uploads", "nombre_fichero, extension, id_tipo_fichero", o.CodIso & "-R2.pdf", "pdf", 49)
        ' is_gestionado "0" keeps both files pending, so they appear in the transmittal list.
        Dim hNuevo = Nuevo("DodoM_mail_uids_email_hash_files", "nombre_file, id_list_uid, id_tipo_fichero, is_gestionado, id_upload", nuevoIso & "-R1.pdf", correo, 49, "0", upNuevo)
        Dim hRev = Nuevo("DodoM_mail_uids_email_hash_files", "nombre_file, id_list_uid, id_tipo_fichero, is_gestionado, id_upload", o.CodIso & "-R2.pdf", correo, 49, "0", upRev)
        Using dlg As New Dialogos()
            Dim gi = AbrirGestionIsometricos(o)
            Try
                Pulsar(Buscar(Of Button)(gi, "bt_transmital"))
                Dim frm = Application.OpenForms.OfType(Of Trasmital_isometricos)().Single()
                Dim dtg = Buscar(Of DataGridView)(frm, "dtg_ficheros")
                ' Two pending files are listed.
                Assert.Equal(2, dtg.Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow))
                Pulsar(Buscar(Of Button)(frm, "bt_gestionar"))
                ' The message states both counts: 1 new isometric and 1 updated revision.
                Assert.True(dlg.Contiene("Se han realizado 1 nuevos isometricos y se han actualizado 1 nuevas revisiones"), String.Join(" | ", dlg.Textos))
                ' Isométrico nuevo con su revisión 1 ligada al fichero.
                Dim iso = Id("SELECT id_isometrico FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_asunto=@p0 AND cod_isometrico=@p1", o.Asunto, nuevoIso)
                Dim rev = Id("SELECT id_revision FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NULL AND id_isometrico=@p0 AND revision='1'", iso)
                Assert.Equal(upNuevo, Id("SELECT id_upload FROM wm_uploads_revision_isometrico WHERE id_revision=@p0", rev))
                ' Revisión 2 del isométrico existente, con su fichero.
                Assert.Equal("2", Txt("SELECT revision FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NULL AND id_isometrico=@p0", o.Iso))
                ' The seeded isometric's single live revision now reads 2, and the newest upload
                ' on that same row (revision0) is upRev.
                Assert.Equal(upRev, Id("SELECT MAX(id_upload) FROM wm_uploads_revision_isometrico WHERE id_revision=@p0", revision0))
                ' Both files are flagged as handled, in id order.
                Assert.Equal("1,1", Txt("SELECT GROUP_CONCAT(is_gestionado ORDER BY id_hash_file) FROM DodoM_mail_uids_email_hash_files WHERE id_hash_file IN (@p0, @p1)", hNuevo, hRev))
                frm.Close()
                ' Segundo correo: C en R2 y el isométrico existente en R3.
                Dim correo2 = Nuevo("DodoM_mail_uids_email_descargados", "id_cuenta_mail_solvirel, cod_list_uid", cuenta, "UID2-" & o.Asunto)
                Dim upRev3 = Nuevo("uploads", "nombre_fichero, extension, id_tipo_fichero", o.CodIso & "-R3.pdf", "pdf", 49)
                ' C is at revision 1 in this subject and at 7 in the other; R2 must update only
                ' this subject's C.
                Nuevo("DodoM_mail_uids_email_hash_files", "nombre_file, id_list_uid, id_tipo_fichero, is_gestionado, id_upload", codC & "-R2.pdf", correo2, 49, "0", Nuevo("uploads", "nombre_fichero, extension, id_tipo_fichero", codC & "-R2.pdf", "pdf", 49))
                Nuevo("DodoM_mail_uids_email_hash_files", "nombre_file, id_list_uid, id_tipo_fichero, is_gestionado, id_upload", o.CodIso & "-R3.pdf", correo2, 49, "0", upRev3)
                Pulsar(Buscar(Of Button)(gi, "bt_transmital"))
                frm = Application.OpenForms.OfType(Of Trasmital_isometricos)().Single()
                Pulsar(Buscar(Of Button)(frm, "bt_gestionar"))
                frm.Close()
                Assert.Equal("2", Txt("SELECT revision FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NULL AND id_isometrico=@p0", isoC))
                ' The other subject's C stays at 7, so matching by code is limited to the subject.
                Assert.Equal("7", Txt("SELECT revision FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NULL AND id_isometrico=@p0", otroIso))
                ' El plano de R2 pasa a su fila del historial; la revisión viva solo lleva el de R3.
                Assert.Equal("2", Txt("SELECT r.revision FROM wm_uploads_revision_isometrico u JOIN gstpr_wm_revision_isometrico r ON r.id_revision=u.id_revision WHERE u.f_eliminar IS NULL AND u.id_upload=@p0", upRev))
                ' upRev has moved to a revision row reading 2 in the history, while the live row
                ' revision0 carries only upRev3.
                Assert.Equal(upRev3.ToString(), Txt("SELECT GROUP_CONCAT(id_upload) FROM wm_uploads_revision_isometrico WHERE f_eliminar IS NULL AND id_revision=@p0", revision0))
                ' Un plano registrado sin revisión viva: la pantalla carga y su revisión queda vacía.
                Dim isoS = Nuevo("gstpr_wm_isometricos", "id_asunto, cod_isometrico", o.Asunto, "S-" & o.Asunto)
                ' S has no revision row at all; upRev3 is reused as its file, and for the two
                ' names added below.
                Nuevo("DodoM_mail_uids_email_hash_files", "nombre_file, id_list_uid, id_tipo_fichero, is_gestionado, id_upload", "S-" & o.Asunto & "-R1.pdf", correo2, 49, "0", upRev3)
                ' Sin extensión ni espacio, o con un espacio antes de la marca de revisión: el código llega hasta la marca.
                For Each n In {"N-" & o.Asunto & "-R1", "M " & o.Asunto & "-R1.pdf"}
                    ' Each name is stored as a pending file of the second mail, with type 49.
                    Nuevo("DodoM_mail_uids_email_hash_files", "nombre_file, id_list_uid, id_tipo_fichero, is_gestionado, id_upload", n, correo2, 49, "0", upRev3)
                Next
                Pulsar(Buscar(Of Button)(gi, "bt_transmital"))
                frm = Application.OpenForms.OfType(Of Trasmital_isometricos)().Single()
                ' The empty revision id in Rows(0) is expected, since M and N do not exist yet and
                ' S has no revision.
                Assert.Equal("", Convert.ToString(Buscar(Of DataGridView)(frm, "dtg_ficheros").Rows(0).Cells("id_revision").Value))
                ' Codes parsed from the names and sorted: "M <subject>" keeps its inner space,
                ' "N-<subject>" had no extension, and each ends right before "-R1".
                Assert.Equal("M " & o.Asunto & "|N-" & o.Asunto & "|S-" & o.Asunto, String.Join("|", Buscar(Of DataGridView)(frm, "dtg_ficheros").Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells("cod_isometrico").Value)).OrderBy(Function(c) c)))
                ' Guardado como revisión nueva, el registrado sin revisión viva la estrena con su fichero.
                Pulsar(Buscar(Of Button)(frm, "bt_gestionar"))
                ' S gets revision 1 with upRev3 attached.
                Assert.Equal(upRev3, Id("SELECT u.id_upload FROM gstpr_wm_revision_isometrico r JOIN wm_uploads_revision_isometrico u ON u.id_revision=r.id_revision WHERE r.f_eliminar IS NULL AND r.revision='1' AND r.id_isometrico=@p0", isoS))
                frm.Close()
                ' Un plano ya registrado, marcado solo como nuevo: no se da de alta otra vez.
                Dim f As New Funciones(o.Asunto.ToString(), Usuario, "1")
                ' Called directly without the screen: -1 when the code is already registered in
                ' the subject. The count below confirms no second row was added.
                Assert.Equal(-1, f.crear_nuevo_isometrico_multiple(New List(Of Hashtable) From {New Hashtable From {{"cod_isometrico", o.CodIso}, {"id_hash_file", hRev}}}))
                Assert.Equal(1, Id("SELECT COUNT(*) FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_asunto=@p0 AND cod_isometrico=@p1", o.Asunto, o.CodIso))
                ' Una revisión que solo se actualiza da su propio id.
                Assert.Equal(rev, f.update_multiple_tabla(New List(Of Hashtable) From {New Hashtable From {{"id_revision", rev}, {"revision", "1"}}}, "gstpr_wm_revision_isometrico", "id_revision", Nothing))
            Finally
                gi.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "Reglas del desglose de producción (J69)"
    ''' <summary>
    ''' Invokes the grid's protected OnCellClick for the named column and row, as a click on that
    ''' cell would, then pumps messages.
    ''' </summary>
    Private Shared Sub Celda(dtg As DataGridView, columna As String, fila As Integer)
        dtg.GetType().GetMethod("OnCellClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dtg, {New DataGridViewCellEventArgs(dtg.Columns(columna).Index, fila)})
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub Desglose_rechaza_embridado_de_union_soldable_y_valida_wps_del_soldador()
        Dim o = NuevaObra(1)
        Dim u = o.Uniones(0)
        ' Un segundo WPS compatible con la unión, también homologado: el soldador elige en la celda wps.
        Dim wps2 = Nuevo("gstpr_calidad_wps", "procedimiento", "WPS2-" & o.Asunto)
        ' wps2 shares the first WPS's key, and the welder is approved in both, so two procedures
        ' are valid for the union.
        Bd.Ejecutar("INSERT INTO DodoM_combinaciones_wps_hash (id_especificacion, id_tipo_union, id_materiales, id_wps, proceso_soldadura) VALUES (@p0, 1, @p0, @p1, 'GTAW')", o.Asunto, wps2)
        Bd.Ejecutar("INSERT INTO DodoM_HomologacionSoldadores (cod_empleado, id_wps, f_homologacion) VALUES (@p0, @p1, CURDATE() - INTERVAL 10 DAY)", o.Soldador, wps2)
        ' A second employee with a welder code but no approval.
        Dim sinHomologar = 9000000 + Azar.Next(0, 999999)
        Bd.Ejecutar("INSERT INTO empleados (cod_empleado, nombre, apellidos, cod_soldador) VALUES (@p0, 'ANA', @p1, @p2)", sinHomologar, "J23NOHOM" & sinHomologar, "N" & sinHomologar)
        Using dlg As New Dialogos()
            dlg.Manejador = Sub(f)
                                ' Handles the WPS picker: Single requires exactly one combo, the
                                ' item containing "[<wps2 id>]" is selected, and OK closes the
                                ' form. FindIndex gives -1 when nothing matches, which leaves no
                                ' item selected.
                                Dim cmb = f.Controls.OfType(Of ComboBox)().Single()
                                cmb.SelectedIndex = cmb.Items.Cast(Of Object)().ToList().FindIndex(Function(i) i.ToString().Contains("[" & wps2 & "]"))
                                f.DialogResult = DialogResult.OK
                            End Sub
            Dim frm = AbrirDesglose(o)
            Try
                Dim gbU = DirectCast(Miembro(frm, "gb_uniones"), Control)
                Pulsar(Buscar(Of Button)(frm, "bt_iso_" & o.Iso))
                ' Embridar una unión que no es bridada ni roscada se rechaza.
                ElegirEmpleado(frm, o.Soldador, "bt_mont1")
                ' Flanging (phase 8) is attempted on a type-1 union, which is not flanged or
                ' threaded, so the whole selection is refused.
                Pulsar(Buscar(Of Button)(gbU, "bt_todos"))
                Pulsar(Buscar(Of Button)(frm, "bt_fase_8"))
                Assert.True(dlg.Contiene("Hay uniones que no son bridadas/roscadas en la seleccion. Proceso cancelado"))
                ' Nothing was stored: fecha_embridado is still null.
                Assert.Null(Bd.Escalar("SELECT fecha_embridado FROM gstpr_wm_datos_produccion_union WHERE f_eliminar IS NULL AND id_union=@p0", u))
                ' Soldador sin homologación: se pregunta; con No no se guarda, con Sí se guarda y queda en el registro.
                ElegirEmpleado(frm, sinHomologar, "bt_sold1")
                ' The queued No answers the continue question of the first press only.
                dlg.Respuestas.Enqueue(DialogResult.No)
                Pulsar(Buscar(Of Button)(frm, "bt_fase_3"))
                Assert.True(dlg.Contiene("¿Desea continuar guardando la producción igualmente?"))
                Assert.Equal("", Txt("SELECT soldador1 FROM gstpr_wm_datos_produccion_union WHERE f_eliminar IS NULL AND id_union=@p0", u))
                ' With the queue now empty, the same question gets Yes and the save goes ahead.
                Pulsar(Buscar(Of Button)(frm, "bt_fase_3"))
                Assert.Equal(sinHomologar.ToString(), Txt("SELECT soldador1 FROM gstpr_wm_datos_produccion_union WHERE f_eliminar IS NULL AND id_union=@p0", u))
                ' The decision is logged for this union and employee with decision_guardar = 1.
                Assert.Equal(1, Id("SELECT COUNT(*) FROM DodoM_wps_no_homologado_log WHERE id_union=@p0 AND cod_empleado=@p1 AND decision_guardar=1", u, sinHomologar))
                ' Soldador homologado en dos WPS compatibles: la celda wps abre el selector y se guarda el elegido.
                Bd.Ejecutar("UPDATE gstpr_wm_datos_produccion_union SET wps = NULL WHERE id_union=@p0", u)
                ' wps was cleared above, so the value checked after the next save must come from
                ' the picker.
                Pulsar(Buscar(Of Button)(frm, "bt_sold1"))
                ElegirEmpleado(frm, o.Soldador, "bt_sold1")
                Dim dtg = Buscar(Of DataGridView)(frm, "dtg_avances_union")
                ' Clicking the wps cell of row 0 opens the picker, and Manejador answers it.
                Celda(dtg, "wps", 0)
                Assert.Contains("[" & wps2 & "]", Convert.ToString(dtg.Rows(0).Cells("wps").Value))
                Pulsar(Buscar(Of Button)(gbU, "bt_todos"))
                Pulsar(Buscar(Of Button)(frm, "bt_fase_3"))
                Assert.Equal(wps2.ToString(), Txt("SELECT wps FROM gstpr_wm_datos_produccion_union WHERE f_eliminar IS NULL AND id_union=@p0", u))
            Finally
                frm.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Desglose_modo_lote_consulta3_y_eleccion_de_tarea_desde_el_rail()
        Dim o = NuevaObra(2)
        Using dlg As New Dialogos()
            ' Lote de consulta 3: solo la primera unión; al soldarla sale del lote y del panel.
            Dim lote As New DesgloseProduccionInversiones With {._asunto = o.Asunto, ._auth_id = Usuario, ._id_cliente = "1",
                .ModoLoteConsulta3 = True, .LoteIdsUnion = New List(Of Integer) From {o.Uniones(0)}}
            ' Batch mode with a single union id in LoteIdsUnion, so only that union may be
            ' offered.
            lote.Show()
            Try
                Pulsar(Buscar(Of Button)(lote, "bt_iso_" & o.Iso))
                Dim gbU = DirectCast(Miembro(lote, "gb_uniones"), Control)
                ' Union buttons are those whose parent is tagged "BTT". Their ids are read from
                ' the button text with Funciones.id_dato, and the result must be exactly the first
                ' union.
                Assert.Equal({o.Uniones(0)}, Todos(Of Button)(gbU).Where(Function(b) b.Parent IsNot Nothing AndAlso Convert.ToString(b.Parent.Tag) = "BTT").Select(Function(b) CInt(New Funciones("0", "0", "0").id_dato(b.Text))).ToArray())
                ' Employee loading must finish before the welder is chosen.
                Esperar(Function() Not DirectCast(Miembro(lote, "Cargar_empleados_worker"), ComponentModel.BackgroundWorker).IsBusy)
                ElegirEmpleado(lote, o.Soldador, "bt_sold1")
                Pulsar(Buscar(Of Button)(gbU, "bt_todos"))
                Pulsar(Buscar(Of Button)(lote, "bt_fase_3"))
                ' After welding, the union leaves LoteIdsUnion, which becomes empty, and its
                ' button leaves the panel.
                Assert.Empty(lote.LoteIdsUnion)
                Assert.Empty(Todos(Of Button)(gbU).Where(Function(b) b.Parent IsNot Nothing AndAlso Convert.ToString(b.Parent.Tag) = "BTT"))
            Finally
                lote.Close()
            End Try
            ' Desde el raíl no llega tarea: el combo no muestra ninguna hasta que se elige, y entonces se cargan sus isométricos.
            Dim rail As New DesgloseProduccionInversiones With {._asunto = o.Asunto, ._auth_id = Usuario, ._id_cliente = "1", .ModoSeleccionTarea = True}
            ' Opened with ModoSeleccionTarea and no task set.
            rail.Show()
            Try
                Dim cmb = Buscar(Of ComboBox)(rail, "cmb_tarea")
                Assert.Equal(-1, cmb.SelectedIndex)
                Assert.Null(Buscar(Of Button)(rail, "bt_iso_" & o.Iso))
                cmb.SelectedValue = o.Tarea
                ' Setting SelectedValue in code does not raise SelectionChangeCommitted, so the
                ' protected handler is invoked to act like a user's choice.
                cmb.GetType().GetMethod("OnSelectionChangeCommitted", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(cmb, {EventArgs.Empty})
                Assert.NotNull(Buscar(Of Button)(rail, "bt_iso_" & o.Iso))
                ' The equipment label follows the chosen task's equipment.
                Assert.Equal(o.CodEquipo, Buscar(Of Label)(rail, "lb_cod_equipo").Text)
            Finally
                rail.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "Rechazos de equipos, isométricos, spools y uniones"
    <Fact>
    Public Sub Rechazos_de_datos_incompletos_o_repetidos()
        Dim o = NuevaObra(2)
        ' SP01 already exists on the isometric, so adding it again must be refused.
        Bd.Ejecutar("INSERT INTO gstpr_wm_tramos (id_isometrico, cod_tramo) VALUES (@p0, 'SP01')", o.Iso)
        Using dlg As New Dialogos()
            ' J67: equipo sin nombre y avance sin equipo ni fase.
            Dim pe = AbrirProduccionEquipos(o)
            Try
                Buscar(Of RadioButton)(pe, "rb_configurar").Checked = True
                ' The name box is empty.
                Pulsar(Buscar(Of Button)(pe, "bt_guardar_nuevo_equipo"))
                Assert.True(dlg.Contiene("El nombre introducido no es correcto. Proceso Cancelado"))
                Buscar(Of RadioButton)(pe, "rb_avances").Checked = True
                ' No equipment or phase is marked, so saving progress is refused.
                Pulsar(Buscar(Of Button)(pe, "bt_guardar_avance_100"))
                Assert.True(dlg.Contiene("Proceso cancelado"))
            Finally
                pe.Close()
            End Try
            ' J72: característica sin isométrico marcado.
            Dim gi = AbrirGestionIsometricos(o)
            Try
                ' Nothing is marked in the isometric list.
                Pulsar(Buscar(Of Button)(gi, "bt_guardar_valores"))
                Assert.True(dlg.Contiene("No ha seleccionado ningún Isometrico. Proceso cancelado"))
            Finally
                gi.Close()
            End Try
            ' J74: spool con un nombre que ya tiene el isométrico.
            Dim gt As New Gestion_Tramos(o.Asunto.ToString(), Usuario, "1") With {.id_isometrico_ = o.Iso}
            gt.Show()
            Try
                Invocar(gt, "crear_tlp_formulario", o.Iso)
                Dim gbTramos = Grupo(gt, "gb_tramos")
                Buscar(Of TextBox)(gbTramos, "tb_buscar").Text = "SP01"
                Pulsar(Todos(Of Button)(Todos(Of TableLayoutPanel)(gbTramos).First(Function(t) Convert.ToString(t.Tag) = "MAS")).First())
                Assert.True(dlg.Contiene("Este isométrico ya contiene un tramo con el mismo nombre. Proceso Cancelado"))
                ' The spool count stays at 1.
                Assert.Equal(1, Id("SELECT COUNT(*) FROM gstpr_wm_tramos WHERE f_eliminar IS NULL AND id_isometrico=@p0", o.Iso))
            Finally
                gt.Close()
            End Try
            ' J75: renombrar una unión con el nombre de otra.
            Dim gu = AbrirGestionUniones(o)
            Try
                Pulsar(BotonId(Grupo(gu, "gb_uniones_uni"), o.Uniones(1)))
                ' U1 is the first union's name, so renaming the second union to it must be
                ' refused.
                dlg.Entradas.Enqueue("U1")
                Pulsar(Buscar(Of Button)(gu, "bt_cambiar_nombre"))
                Assert.True(dlg.Contiene("Ya existe una unión con ese nombre en el isométrico. Proceso cancelado"))
                Assert.Equal("U2", Txt("SELECT cod_union FROM gstpr_wm_uniones WHERE id_union=@p0", o.Uniones(1)))
            Finally
                gu.Close()
            End Try
        End Using
    End Sub
#End Region

End Class
