' UI tests that drive the program's forms as a user would and then check both what the forms show
' and what was written to the shared database. Each test creates its own subject id in the
' 925000–929999 range and its rows, sets the fields the program sets, shows the form, and fills
' controls and presses buttons through reflection. A Dialogos instance must exist before the first
' click: its timer keeps ticking inside the modal loop a click opens, and answers message boxes
' and other dialogs. Esperar pumps messages until asynchronous loads finish. Each test's main form
' is closed in a Finally block so a failed assertion does not leave it open.
Imports System.IO
Imports System.Reflection

''' <summary>
''' Trabajos J86–J97: control de materiales, checklist de bridas, soportes, liberación de
''' spools y los de proyecto (asunto, OT, partes de horas, aprobación, presencia y cronograma). Cada
''' prueba crea su asunto (925xxx) y sus filas, abre el formulario como lo abre el programa y pulsa
''' sus botones; los avisos modales se contestan y se registran con <see cref="Dialogos"/>.
''' </summary>
Public Class Trabajos_J86_J97

#Region "Ayudas"
    ''' <summary>
    ''' A single shared generator, used only to pick the random catalog material id in
    ''' NuevosMateriales.
    ''' </summary>
    Private Shared ReadOnly Azar As New Random()
    ''' <summary>
    ''' Employee code passed as _auth_id to every form. J95 also uses it as a group member code and
    ''' as a creator value, so a group row left for it would change what other tests see.
    ''' </summary>
    Private Const Usuario As String = "9250001"

    ''' <summary>Contesta los MessageBox/InputBox modales que abre el código y guarda su texto.</summary>
    Private NotInheritable Class Dialogos
        Implements IDisposable
        ''' <summary>
        ''' Every message box text and every other modal caption, in the order they were answered.
        ''' It is never cleared, so Contiene also matches texts from earlier steps of the same test.
        ''' </summary>
        Public ReadOnly Textos As New List(Of String)
        ''' <summary>
        ''' Answers given to message boxes, first in, first out. When the queue is empty a message
        ''' box gets Yes, so a test only enqueues an answer when it needs something else, as CrearOt
        ''' does with OK.
        ''' </summary>
        Public ReadOnly Respuestas As New Queue(Of DialogResult)
        ''' <summary>
        ''' A WinForms timer ticks on the UI thread. It still fires while MessageBox.Show or
        ''' ShowDialog runs its own modal loop inside a button handler, which is what lets this
        ''' class close dialogs that block the test thread.
        ''' </summary>
        Private ReadOnly _t As New Timer With {.Interval = 40}
        ''' <summary>Para diálogos propios (no MessageBox): recibe el formulario modal.</summary>
        Public Manejador As Action(Of Form)
        ''' <summary>Texto que se escribe en la caja de un InputBox antes de aceptarlo.</summary>
        Public TextoEntrada As String = ""
        ''' <summary>
        ''' The answers passed here are queued before the timer starts. For example, New
        ''' Dialogos(DialogResult.Yes) answers the first message box with Yes and later ones with
        ''' the default, which is also Yes.
        ''' </summary>
        Sub New(ParamArray iniciales() As DialogResult)
            For Each r In iniciales
                Respuestas.Enqueue(r)
            Next
            AddHandler _t.Tick, AddressOf Revisar
            _t.Start()
        End Sub
        ''' <summary>
        ''' Runs every 40 ms. It takes a snapshot of the open forms with ToList because setting
        ''' DialogResult closes a form, which would change Application.OpenForms during the loop.
        ''' </summary>
        Private Sub Revisar(sender As Object, e As EventArgs)
            For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                ' The form under test is opened with Show, so it is not modal and is never touched
                ' here. Hidden forms are skipped too.
                If Not f.Modal OrElse Not f.Visible Then Continue For
                ' Message boxes are recognised by their runtime type name and read through the
                ' private field msgbox_text. If the field is not found, the null-conditional call
                ' yields Nothing and Convert.ToString turns that into an empty string rather than
                ' throwing.
                If f.GetType().Name = "MessageBoxForm" Then
                    Dim campo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    Textos.Add(Convert.ToString(campo?.GetValue(f)))
                    ' With the environment variable J25DEBUG set to 1, every answered text is
                    ' echoed to the console, which helps when a test stops on an unexpected
                    ' dialog.
                    If Environment.GetEnvironmentVariable("J25DEBUG") = "1" Then Console.WriteLine("DIALOGO: " & Textos.Last())
                    ' Setting DialogResult on the modal form closes it, and that value becomes the
                    ' return value of the program's MessageBox.Show call.
                    f.DialogResult = If(Respuestas.Count > 0, Respuestas.Dequeue(), DialogResult.Yes)
                ElseIf Manejador IsNot Nothing Then
                    ' Once a handler is set, it receives every other modal form: file dialogs,
                    ' input boxes and custom windows. It must close the form itself. If it does
                    ' not, the same form is passed to it again on the next tick.
                    Manejador(f)
                Else
                    ' With no handler, any other modal form is treated as an input box. Its
                    ' caption is recorded, TextoEntrada goes into its first TextBox, and the form
                    ' is accepted with OK.
                    Textos.Add(f.Text)
                    If Environment.GetEnvironmentVariable("J25DEBUG") = "1" Then Console.WriteLine("FORM: " & f.GetType().Name & " " & f.Text)
                    Dim tb = Todos(Of TextBox)(f).FirstOrDefault()
                    If tb IsNot Nothing Then tb.Text = TextoEntrada
                    f.DialogResult = DialogResult.OK
                End If
            Next
        End Sub
        ''' <summary>
        ''' A case-insensitive substring search over every recorded text, skipping Nothing entries.
        ''' For example, Contiene("soporte creado.") matches a box that says "Soporte creado.".
        ''' </summary>
        Public Function Contiene(texto As String) As Boolean
            Return Textos.Any(Function(t) t IsNot Nothing AndAlso t.IndexOf(texto, StringComparison.OrdinalIgnoreCase) >= 0)
        End Function
        ''' <summary>
        ''' Stops the timer. Dialogs that open after this are no longer answered and would block the
        ''' test, so every test keeps its form work inside the Using block.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _t.Stop()
            _t.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' The new id is one more than the highest id already in the range, but never below 925000.
    ''' With no rows, IFNULL gives 0, 0 + 1 = 1, and GREATEST returns 925000. If 925041 is the
    ''' highest, the result is 925042.
    ''' </summary>
    Private Shared Function NuevoAsunto() As Integer
        ' Un asunto que ninguna pasada anterior usó: sus filas se quedan en la base y un id repetido las mostraría.
        Dim a = Bd.Id("SELECT GREATEST(925000, IFNULL(MAX(id_asunto), 0) + 1) FROM asuntos WHERE id_asunto BETWEEN 925000 AND 929999")
        ' The name "ASUNTO J25 " followed by the id is what later tests expect to see in form
        ' captions and in grid cells.
        Bd.Ejecutar("INSERT INTO asuntos (id_asunto, asunto) VALUES (@p0, @p1)", a, "ASUNTO J25 " & a)
        Return a
    End Function

    ''' <summary>
    ''' Has two modes. With no condition, it pumps messages for about 300 ms so pending paints and
    ''' posted calls can run. With a condition, it polls every 20 ms until the condition holds or ms
    ''' (20 s by default) runs out, and then fails with "tiempo de espera agotado".
    ''' </summary>
    Private Shared Sub Esperar(Optional condicion As Func(Of Boolean) = Nothing, Optional ms As Integer = 20000)
        Dim fin = Date.Now.AddMilliseconds(If(condicion Is Nothing, 300, ms))
        Do
            ' DoEvents lets background-worker completions, BeginInvoke calls and timer ticks
            ' (including the Dialogos timer) run on the test thread between checks.
            Application.DoEvents()
            If condicion IsNot Nothing AndAlso condicion() Then Return
            Threading.Thread.Sleep(20)
        Loop While Date.Now < fin
        ' The condition is checked once more after the deadline, so a condition that became true
        ' during the last sleep still passes.
        If condicion IsNot Nothing Then Assert.True(condicion(), "tiempo de espera agotado")
    End Sub

    ''' <summary>
    ''' Calls a method of any visibility, instance or static, chosen by name and parameter count.
    ''' When several overloads share that count, the first one GetMethods returns wins. Passing a
    ''' Type instead of an object calls the static method with no target.
    ''' </summary>
    Private Shared Function Invocar(obj As Object, metodo As String, ParamArray args() As Object) As Object
        Dim t = If(TypeOf obj Is Type, DirectCast(obj, Type), obj.GetType())
        Dim mi = t.GetMethods(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).
            First(Function(m) m.Name = metodo AndAlso m.GetParameters().Length = args.Length)
        Try
            ' For example, Invocar(frm, "On_isometrico_confirmado", Nothing, EventArgs.Empty)
            ' reaches a two-parameter event handler without a real focus or key event.
            Return mi.Invoke(If(TypeOf obj Is Type, Nothing, obj), args)
        Catch ex As TargetInvocationException
            ' Throws the method's own exception instead of the reflection wrapper, so assertion
            ' failures and program errors show their real type.
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' The cast throws InvalidCastException when the member exists but is a different control type,
    ''' which shows a wrong name at the point of lookup.
    ''' </summary>
    Private Shared Function Ctl(Of T As Control)(obj As Object, nombre As String) As T
        Return DirectCast(Miembro(obj, nombre), T)
    End Function

    ''' <summary>
    ''' Looks for a property first and then a field, both instance only. Visual Basic exposes
    ''' WithEvents controls as properties, so designer controls are found through the first branch.
    ''' If neither exists, GetField returns Nothing and the call fails with a null reference.
    ''' </summary>
    Private Shared Function Miembro(obj As Object, nombre As String) As Object
        Dim bf = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
        Dim p = obj.GetType().GetProperty(nombre, bf)
        Return If(p IsNot Nothing, p.GetValue(obj), obj.GetType().GetField(nombre, bf).GetValue(obj))
    End Function

    ''' <summary>Clic izquierdo sobre el control, como el del ratón bajo Mono: un Button recibe Click con EventArgs.Empty (ButtonBase.OnMouseUp).</summary>
    Private Shared Sub Pulsar(c As Control)
        Assert.NotNull(c)
        ' Calls the protected OnClick directly, without a mouse-down, so it does not depend on
        ' focus or on where the control sits. Other controls get left-button MouseEventArgs at
        ' 0,0, so handlers that cast e to MouseEventArgs still work. Any dialog the handler opens
        ' is answered by Dialogos while Invoke blocks.
        c.GetType().GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {If(TypeOf c Is Button, EventArgs.Empty, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Leaves out the placeholder row that editable grids add at the bottom, so Single and Count
    ''' refer only to data rows.
    ''' </summary>
    Private Shared Function Filas(dgv As DataGridView) As List(Of DataGridViewRow)
        Return dgv.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).ToList()
    End Function

    ''' <summary>
    ''' Clears the selection first, so only rows matching pred stay selected. Function(r) True
    ''' selects every data row.
    ''' </summary>
    Private Shared Sub Seleccionar(dgv As DataGridView, pred As Func(Of DataGridViewRow, Boolean))
        dgv.ClearSelection()
        For Each r In Filas(dgv).Where(pred)
            r.Selected = True
        Next
    End Sub
#End Region

#Region "J86 Control de materiales"
    ''' <summary>
    ''' Ids created by NuevosMateriales, shared between the setup and the assertions of the
    ''' materials tests.
    ''' </summary>
    Private Class Materiales
        Public Asunto, Iso, Spool, Material, Import As Integer
        Public CodIso As String
    End Class

    ''' <summary>
    ''' Asunto con un isométrico y su spool, un material del catálogo del cliente y una importación con
    ''' una línea resuelta (10 necesarios, 4 servidos) y una entrega identificada solo por tag (3 servidos).
    ''' </summary>
    Private Shared Function NuevosMateriales() As Materiales
        ' Each Nuevo call passes the value returned by the previous one, so the isometric comes
        ' before its spool.
        Dim m As New Materiales With {.Asunto = NuevoAsunto()}
        m.CodIso = "ISO-CM-" & m.Asunto
        m.Iso = Nuevo("gstpr_wm_isometricos", "id_asunto, cod_isometrico", m.Asunto, m.CodIso)
        m.Spool = Nuevo("gstpr_wm_tramos", "id_isometrico, cod_tramo", m.Iso, "SP1")
        ' Random.Next excludes its upper bound, so the id falls between 92500000 and 92599998.
        m.Material = 92500000 + Azar.Next(0, 99999)
        Bd.Ejecutar("INSERT INTO gstpr_prod_list_material_cliente (id_material, cod_material_cliente, descripcion, tipo_pieza) VALUES (@p0, @p1, 'CODO 90 2""', 'CODO')", m.Material, "MAT-" & m.Material)
        m.Import = Nuevo("DodoM_cm_import", "id_asunto, fichero, tipo_documento, f_generacion, f_crear", m.Asunto, "reparto.xlsx", "REPARTO", Date.Now, Date.Now)
        ' The resolved import line: known isometric code and spool SP1, 10 needed and 4 served.
        ' This becomes the single consolidated line that the tests check.
        Bd.Ejecutar("INSERT INTO DodoM_cm_import_linea (id_import, resolucion, cod_isometrico, cod_spool, id_material, cod_material, clase, unidad, cant_necesaria, cant_servida) VALUES (@p0, 'ok', @p1, 'SP1', @p2, @p3, 'A1', 'UD', 10, 4)", m.Import, m.CodIso, m.Material, "MAT-" & m.Material)
        ' A line with only a tag and resolution 'sin_isometrico' cannot be placed on a spool, so
        ' it appears in the exceptions grid until a destination is assigned.
        Bd.Ejecutar("INSERT INTO DodoM_cm_import_linea (id_import, resolucion, tag, id_material, cod_material, clase, unidad, cant_servida) VALUES (@p0, 'sin_isometrico', @p1, @p2, @p3, 'A1', 'UD', 3)", m.Import, "TAG-" & m.Asunto, m.Material, "MAT-" & m.Material)
        ' Rebuilds the consolidated data from the import lines. It has to run after every change
        ' to those lines and before the form loads, which is why the tests call it again after
        ' editing the imports.
        ControlMaterialesConsultas.Reconsolidar(m.Asunto)
        Return m
    End Function

    Private Shared Function AbrirControlMateriales(m As Materiales) As Control_Materiales_Panel
        ' The fields are set in the initializer, before Show, because loading the form reads them.
        Dim frm As New Control_Materiales_Panel With {._asunto = m.Asunto, ._auth_id = Usuario, ._id_cliente = "1"}
        frm.Show()
        EsperarMateriales(frm)
        Return frm
    End Function

    Private Shared Sub EsperarMateriales(frm As Control_Materiales_Panel)
        ' Loading is done when the private _cargando flag is False and dgvLineas has a data
        ' source. The extra short pump afterwards lets formatting events that run after binding
        ' finish.
        Esperar(Function() Not CBool(Miembro(frm, "_cargando")) AndAlso DirectCast(Miembro(frm, "dgvLineas"), DataGridView).DataSource IsNot Nothing)
        Esperar()
    End Sub

    <Fact>
    Public Sub J86_Control_de_materiales_cerrar_reabrir_asignar_y_excel()
        Dim m = NuevosMateriales()
        ' Tubo (M) en un spool de dos uniones, U1 soldada y U2 anulada: soldado del todo. Una importación anterior repite el tag.
        Bd.Ejecutar("UPDATE DodoM_cm_import_linea SET unidad = 'M' WHERE id_import = @p0", m.Import)
        Dim u1 = Nuevo("gstpr_wm_uniones", "id_isometrico, id_tramo, cod_union", m.Iso, m.Spool, "U1")
        Dim u2 = Nuevo("gstpr_wm_uniones", "id_isometrico, id_tramo, cod_union, f_anular", m.Iso, m.Spool, "U2", Date.Now)
        ' Both unions use the test material, so that material ends up joined by them.
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_configuracion (id_union, id_material1) VALUES (@p0, @p2), (@p1, @p2)", u1, u2, m.Material)
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_produccion_union (id_union, fecha_soldado) VALUES (@p0, NOW())", u1)
        Dim viejo = Nuevo("DodoM_cm_import", "id_asunto, fichero, tipo_documento, f_generacion, f_crear", m.Asunto, "reparto_a.xlsx", "REPARTO", Date.Now.AddDays(-1), Date.Now)
        ' The older import repeats the same tag with 3 served. The exceptions grid still shows a
        ' single row for that tag.
        Bd.Ejecutar("INSERT INTO DodoM_cm_import_linea (id_import, resolucion, tag, id_material, cod_material, clase, unidad, cant_servida) VALUES (@p0, 'sin_isometrico', @p1, @p2, @p3, 'A1', 'M', 3)", viejo, "TAG-" & m.Asunto, m.Material, "MAT-" & m.Material)
        ControlMaterialesConsultas.Reconsolidar(m.Asunto)
        ' TextoEntrada answers the reason prompt that btCerrar opens, and is later checked in the
        ' DodoM_cm_cierre row.
        Using dlg As New Dialogos() With {.TextoEntrada = "Recibido en obra"}
            Dim frm = AbrirControlMateriales(m)
            Try
                Dim lineas = DirectCast(Miembro(frm, "dgvLineas"), DataGridView)
                ' La rejilla llena su pestaña: sin acoplar, bajo Mono quedaba en 240x150 y ocultaba las columnas.
                Assert.Equal(DockStyle.Fill, lineas.Dock)
                ' Single also checks that the tag-only lines do not add rows to the lines grid.
                Dim fila = Filas(lineas).Single()
                Assert.Equal(m.CodIso, fila.Cells("isometrico").Value)
                Assert.Equal("SP1", fila.Cells("spool").Value)
                Assert.Equal(10D, Convert.ToDecimal(fila.Cells("necesario").Value))
                Assert.Equal(4D, Convert.ToDecimal(fila.Cells("servido").Value))
                ' 4 served out of 10 needed gives "parcial".
                Assert.Equal("parcial", fila.Cells("estado").Value)
                ' U2 anulada no cuenta: 1 extremo aplicado y el tubo del spool soldado, consumido entero.
                Assert.Equal(1, Convert.ToInt32(fila.Cells("aplicado").Value))
                ' The full 10 needed counts as consumed, not a share per union.
                Assert.Equal(10D, Convert.ToDecimal(fila.Cells("consumido").Value))
                Dim excepciones = DirectCast(Miembro(frm, "dgvExcepciones"), DataGridView)
                Assert.Equal("TAG-" & m.Asunto, Filas(excepciones).Single().Cells("tag").Value)

                ' Cerrar a mano con motivo: la línea pasa a completa.
                Seleccionar(lineas, Function(r) True)
                Pulsar(DirectCast(Miembro(frm, "btCerrar"), Button))
                EsperarMateriales(frm)
                ' The closure is stored per subject, isometric, spool and material, with the
                ' reason typed into the input box.
                Assert.Equal("Recibido en obra", Txt("SELECT motivo FROM DodoM_cm_cierre WHERE id_asunto=@p0 AND id_isometrico=@p1 AND id_spool=@p2 AND id_material=@p3", m.Asunto, m.Iso, m.Spool, m.Material))
                Assert.Equal("completo", Filas(lineas).Single().Cells("estado").Value)
                Assert.Equal("Sí", Filas(lineas).Single().Cells("cerrada").Value)

                ' Reabrir: sin cierre vuelve a parcial.
                Seleccionar(lineas, Function(r) True)
                Pulsar(DirectCast(Miembro(frm, "btReabrir"), Button))
                EsperarMateriales(frm)
                ' The closure row is deleted, not marked, because the count for the whole subject
                ' drops to 0.
                Assert.Equal(0, Id("SELECT COUNT(*) FROM DodoM_cm_cierre WHERE id_asunto=@p0", m.Asunto))
                Assert.Equal("parcial", Filas(lineas).Single().Cells("estado").Value)
                ' Cancelar el motivo no cierra nada.
                dlg.Manejador = Sub(f) f.DialogResult = DialogResult.Cancel
                Pulsar(DirectCast(Miembro(frm, "btCerrar"), Button))
                EsperarMateriales(frm)
                dlg.Manejador = Nothing
                Assert.Equal(0, Id("SELECT COUNT(*) FROM DodoM_cm_cierre WHERE id_asunto=@p0", m.Asunto))

                ' Asignar destino a la entrega por tag (isométrico y spool): se reconsolida y sirve la línea.
                DirectCast(Miembro(frm, "tabs"), TabControl).SelectedIndex = 4
                Seleccionar(excepciones, Function(r) True)
                dlg.Manejador = Sub(f)
                                    ' The destination window gets its first combo set to item 0
                                    ' and its second to item 1 before Asignar is pressed. The
                                    ' assertion below expects that choice to resolve to the
                                    ' created isometric and spool. Any other modal form, such as a
                                    ' confirmation, is accepted with OK.
                                    If TypeOf f Is ControlMaterialesAsignarDestino Then
                                        Dim combos = Todos(Of ComboBox)(f)
                                        combos(0).SelectedIndex = 0
                                        combos(1).SelectedIndex = 1
                                        Pulsar(Todos(Of Button)(f).First(Function(b) b.Text = "Asignar"))
                                    Else
                                        f.DialogResult = DialogResult.OK
                                    End If
                                End Sub
                Pulsar(DirectCast(Miembro(frm, "btAsignar"), Button))
                EsperarMateriales(frm)
                dlg.Manejador = Nothing
                Assert.Equal(m.Spool, Id("SELECT id_spool FROM DodoM_cm_asignacion WHERE id_asunto=@p0 AND tag=@p1 AND id_isometrico=@p2", m.Asunto, "TAG-" & m.Asunto, m.Iso))
                Assert.Empty(Filas(excepciones))
                ' Assigning a destination writes DodoM_cm_asignacion and leaves the import lines
                ' as they were.
                Assert.Equal("sin_isometrico", Txt("SELECT resolucion FROM DodoM_cm_import_linea WHERE id_import=@p0", viejo))
                ' Served goes from 4 to 7: the resolved line's 4 plus 3 from the tag entries.
                ' Although two imports each carry 3 for the same tag, only one 3 is added.
                Assert.Equal(7D, Convert.ToDecimal(Filas(lineas).Single().Cells("servido").Value))

                ' Excel de la pestaña activa, en el fichero que se elige.
                DirectCast(Miembro(frm, "tabs"), TabControl).SelectedIndex = 0
                ' The file name carries the subject id, so runs for different subjects do not
                ' overwrite each other.
                Dim ruta = Path.Combine(Path.GetTempPath(), "j86_" & m.Asunto & ".xlsx")
                ' Un fichero de una pasada anterior con el mismo asunto haría preguntar al diálogo si se reemplaza, y el aviso quedaría sin cerrar.
                File.Delete(ruta)
                ' Only non-message-box forms, such as the save dialog, reach ElegirFichero. The
                ' later "Exportado a" notice is not a modal box, since the result is read from
                ' lblEstado.
                dlg.Manejador = Sub(f)
                                    If f.GetType().Name <> "MessageBoxForm" Then ElegirFichero(f, ruta)
                                End Sub
                Pulsar(DirectCast(Miembro(frm, "btExcel"), Button))
                dlg.Manejador = Nothing
                Assert.Equal("Exportado a " & ruta, DirectCast(Miembro(frm, "lblEstado"), Label).Text)
                Using wb As New NPOI.XSSF.UserModel.XSSFWorkbook(ruta)
                    Dim hoja = wb.GetSheet("Materiales")
                    ' Row 0 is the header. The lookup only needs the text "Isométrico" somewhere
                    ' in it, not in a fixed column.
                    Assert.Equal("Isométrico", hoja.GetRow(0).Cells.Select(Function(c) c.ToString()).First(Function(c) c = "Isométrico"))
                    Assert.Contains(m.CodIso, hoja.GetRow(1).Cells.Select(Function(c) c.ToString()))
                End Using

                ' Pantalla anterior: abre Control_Materiales con las asignaciones del asunto.
                Pulsar(DirectCast(Miembro(frm, "btPantallaAnterior"), Button))
                ' Pressing the button must open exactly one Control_Materiales, otherwise Single
                ' throws.
                Dim ant = Application.OpenForms.OfType(Of Control_Materiales)().Single()
                Esperar()
                Dim grids = Todos(Of DataGridView)(ant)
                Assert.Equal("TAG-" & m.Asunto, Filas(grids(2)).Single().Cells("tag").Value)
                Assert.Equal(1, Convert.ToInt32(Filas(grids(2)).Single().Cells("lineas").Value))
                ant.Close()
            Finally
                frm.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "J87 Checklist de uniones bridadas"
    ''' <summary>Contesta el diálogo de fichero de Mono escribiendo la ruta y pulsando Abrir/Guardar.</summary>
    Private Shared Sub ElegirFichero(f As Form, ruta As String)
        ' Mono's file dialog is answered by typing into its first editable combo. If it has none,
        ' the dialog is cancelled so the test does not hang on it.
        Dim combo = Todos(Of ComboBox)(f).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
        If combo Is Nothing Then f.DialogResult = DialogResult.Cancel : Return
        combo.Text = ruta
        ' Ampersands are removed because they mark access keys. Only the English captions Open and
        ' Save are matched. If neither button exists, First throws.
        Todos(Of Button)(f).First(Function(b) b.Text.Replace("&", "") = "Open" OrElse b.Text.Replace("&", "") = "Save").PerformClick()
    End Sub

    <Fact>
    Public Sub J87_Checklist_bridas_uniones_datos_excel_y_documento()
        Dim asunto = NuevoAsunto()
        Dim iso = Nuevo("gstpr_wm_isometricos", "id_asunto, cod_isometrico", asunto, "ISO-BR-" & asunto)
        Dim uniones As New List(Of Integer)
        ' Uniones de 6" con pernos de 3/4" (par de apriete del catálogo por diámetro, rating, serie y material).
        Dim d6 = Nuevo("gstpr_iso_diametros", "diametro_pulgadas", "6"), d34 = Nuevo("gstpr_iso_diametros", "diametro_pulgadas", "3/4")
        ' One torque catalog row: 6" diameter, rating 9250, series 1, material 9250, 3/4" bolts,
        ' 12 bolts. The unions below use exactly these keys so they find it.
        Nuevo("gstpr_wm_bridas_datos_par_apriete", "id_diametro, id_rating, id_serie, id_material, id_diametro_perno, n_pernos", d6, 9250, 1, 9250, d34, 12)
        For i = 1 To 2
            Dim u = Nuevo("gstpr_wm_uniones", "id_isometrico, cod_union", iso, "B" & i)
            ' Union type 10 with the same diameter, rating and material as the catalog row.
            ' Together with series 1 in the next insert, this completes the key of the torque row.
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, id_isometrico, tipo_union, diametro, rating, material) VALUES (@p0, @p1, 10, @p2, 9250, 9250)", u, iso, d6)
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_bridada_generales (id_union, id_serie) VALUES (@p0, 1)", u)
            uniones.Add(u)
        Next
        Dim junta = Nuevo("gstpr_wm_bridas_tipos_juntas", "nombre_corto, tipo_junta", "ESP", "Espirometálica J25")
        ' The wrench was calibrated 30 days ago and is renewed in 300 days, so it is within its
        ' dates today. Its range is 50 to 300.
        Dim llave = Nuevo("gstpr_wm_bridas_dinamometricas", "cod_dinamometrica, rango_min, rango_max, f_calibracion, f_renovacion", "DIN-" & asunto, "50", "300", Date.Today.AddDays(-30), Date.Today.AddDays(300))
        ' TextoEntrada becomes the name of the new checklist when bt_check_list asks for one.
        Using dlg As New Dialogos() With {.TextoEntrada = "CHK J87 " & asunto}
            Dim frm As New Check_list_bridas With {._asunto = asunto, ._auth_id = Usuario, ._id_cliente = "1"}
            frm.Show()
            Esperar()
            Try
                ' Isométrico confirmado en su buscador: aparecen sus uniones bridadas.
                Buscar(Of TextBox)(frm, "tb_iso").Text = "(" & iso & ") ISO-BR-" & asunto
                Invocar(frm, "On_isometrico_confirmado", Nothing, EventArgs.Empty)
                Dim tlpUniones = Buscar(Of TableLayoutPanel)(frm, "tlp_uniones")
                ' Union buttons are the ones whose text starts with "(" (the "(id) code" format).
                ' Other buttons in the same panel are left out, and there must be exactly one per
                ' union.
                Dim botones = Todos(Of Button)(tlpUniones).Where(Function(b) b.Text.StartsWith("(")).ToList()
                Assert.Equal(2, botones.Count)

                ' Excel sin checklist elegido: no hace nada.
                Pulsar(Buscar(Of Button)(frm, "bt_check_list_excel"))

                ' Nuevo checklist con el nombre que se pide.
                Pulsar(Buscar(Of Button)(frm, "bt_check_list"))
                Assert.True(dlg.Contiene("Proceso realizado"))
                ' The new checklist is found by subject among rows with no deletion date, and its
                ' "(id) name" text is then typed into the checklist box as the search would do.
                Dim idCl = Id("SELECT id_check_list_bridas FROM DodoM_chkl_check_list_bridas WHERE id_asunto=@p0 AND f_eliminar IS NULL", asunto)
                Buscar(Of TextBox)(frm, "id_check_list_bridas").Text = "(" & idCl & ") CHK J87 " & asunto

                ' Añadir las uniones seleccionadas.
                For Each b In botones
                    ' AccessibleDescription "1" is the mark the form reads as "selected": both
                    ' unions are added, as the count of 2 shows.
                    b.AccessibleDescription = "1"
                Next
                Pulsar(Buscar(Of Button)(frm, "bt_anadir_union"))
                Assert.True(dlg.Contiene("Se han insertado las uniones seleccionadas"))
                Assert.Equal(2, Id("SELECT COUNT(*) FROM gstpr_wm_datos_caracteristicas_union_bridada_generales WHERE id_check_list_bridas=@p0", idCl))

                ' Datos de apriete: sin tipo de junta se rechaza; con junta, par manual y llave elegida se guardan.
                Buscar(Of TextBox)(frm, "tb_par_de_apriete").Text = "120"
                ' With the automatic wrench choice off, the wrench typed into tb_dinamometrica is
                ' the one stored.
                Buscar(Of CheckBox)(frm, "chk_auto_dinamometrica").Checked = False
                Buscar(Of TextBox)(frm, "tb_dinamometrica").Text = "(" & llave & ") DIN-" & asunto
                Pulsar(Buscar(Of Button)(frm, "bt_guardar"))
                Assert.True(dlg.Contiene("Faltan datos obligatorios para guardar: tipo de junta"))
                Buscar(Of TextBox)(frm, "id_tipo_junta").Text = "(" & junta & ") Espirometálica J25"
                Pulsar(Buscar(Of Button)(frm, "bt_guardar"))
                ' The message carries the count of unions updated. On failure, every recorded
                ' dialog text is shown.
                Assert.True(dlg.Contiene("Datos guardados en 2 unión(es)"), String.Join(" | ", dlg.Textos))
                For Each u In uniones
                    ' The cast to DECIMAL(10,0) turns the stored value into "120" whatever scale
                    ' the column has.
                    Assert.Equal("120", Txt("SELECT CAST(par_apriete AS DECIMAL(10,0)) FROM gstpr_wm_datos_caracteristicas_union_bridada_generales WHERE id_union=@p0", u))
                    Assert.Equal("DIN-" & asunto, Txt("SELECT dinamometrica FROM gstpr_wm_datos_caracteristicas_union_bridada_generales WHERE id_union=@p0", u))
                Next
                Dim grid = Buscar(Of DataGridView)(frm, "dtg_check_list_bridas")
                Assert.Equal(2, Filas(grid).Count)

                ' Excel desde su plantilla.
                Dim nombre = "(" & idCl & ") CHK J87 " & asunto
                ' The workbook path is built from the checklist's "(id) name" text. An old file is
                ' deleted so the workbook opened below is the one just written.
                Dim xlsx = "C:\Solvirel_dodom\Control_Calidad\Uniones_Bridadas\" & nombre & ".xlsx"
                If File.Exists(xlsx) Then File.Delete(xlsx)
                Pulsar(Buscar(Of Button)(frm, "bt_check_list_excel"))
                Assert.True(dlg.Contiene("Excel generado correctamente"), String.Join(" | ", dlg.Textos))
                Using wb As New NPOI.XSSF.UserModel.XSSFWorkbook(xlsx)
                    Dim hoja = wb.GetSheet("Hoja1")
                    ' Rows 7 and 8 (zero-based) are the first data rows of the template, one per
                    ' union in code order.
                    Assert.Equal("B1", hoja.GetRow(7).GetCell(0).ToString())
                    Assert.Equal("B2", hoja.GetRow(8).GetCell(0).ToString())
                    ' Diámetro (C) y diámetro de perno (E) como números.
                    Assert.Equal(6.0, hoja.GetRow(7).GetCell(2).NumericCellValue)
                    ' Column E holds the bolt diameter as a number: the "3/4" label becomes 0.75.
                    Assert.Equal(0.75, hoja.GetRow(7).GetCell(4).NumericCellValue)
                End Using

                ' Documento firmado: se elige el PDF y se sube al SFTP, vinculado al checklist.
                Dim pdf = Path.Combine(Path.GetTempPath(), "j87_" & asunto & ".pdf")
                ' The content only has to exist. It is never read as a PDF here.
                File.WriteAllText(pdf, "%PDF-1.4 firmado " & asunto)
                dlg.Manejador = Sub(f)
                                    If f.GetType().Name = "MessageBoxForm" Then Return
                                    ElegirFichero(f, pdf)
                                End Sub
                Pulsar(Buscar(Of Button)(frm, "bt_check_list_pdf"))
                ' The upload finishes after the click returns, so the test waits for the upload
                ' row and then for the confirmation text.
                Esperar(Function() Id("SELECT COUNT(*) FROM wm_uploads_check_list_bridas WHERE id_check_list_bridas=@p0", idCl) > 0)
                dlg.Manejador = Nothing
                Esperar(Function() dlg.Contiene("Documento subido"))

                ' Eliminar el checklist.
                Pulsar(Buscar(Of Button)(frm, "bt_check_list_eliminar"))
                ' Deletion only sets f_eliminar, so the row is still there to query.
                Assert.NotEqual("", Txt("SELECT f_eliminar FROM DodoM_chkl_check_list_bridas WHERE id_check_list_bridas=@p0", idCl))
            Finally
                frm.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "J88 Soportes"
    <Fact>
    Public Sub J88_Soportes_alta_despiece_vinculos_y_fechas()
        Dim asunto = NuevoAsunto()
        Dim iso = Nuevo("gstpr_wm_isometricos", "id_asunto, cod_isometrico", asunto, "ISO-SOP-" & asunto)
        Dim tramo = Nuevo("gstpr_wm_tramos", "id_isometrico, cod_tramo", iso, "T1")
        ' U1's code contains "SP7", the name the support gets below. This is what the
        ' code-similarity match uses later.
        Dim u1 = Nuevo("gstpr_wm_uniones", "id_isometrico, id_tramo, cod_union", iso, tramo, "U1-SP7")
        Dim u2 = Nuevo("gstpr_wm_uniones", "id_isometrico, id_tramo, cod_union", iso, tramo, "U2")
        For Each u In {u1, u2}
            ' Each union gets a state row with state 1 for all three state columns.
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_estados_union (id_union, id_estado_activo, id_estado_ensayo, id_estado_fabricacion) VALUES (@p0, 1, 1, 1)", u)
        Next
        Using dlg As New Dialogos()
            Dim frm As New Gestion_Soportes With {._asunto = asunto, ._auth_id = Usuario, ._id_cliente = "1"}
            frm.Show()
            Esperar()
            Try
                Buscar(Of TextBox)(frm, "tb_iso").Text = "(" & iso & ") ISO-SOP-" & asunto
                Invocar(frm, "On_isometrico_cambiado", Nothing, EventArgs.Empty)
                Dim gbSoportes = DirectCast(Miembro(frm, "gb_soportes"), GroupBox)
                ' The panels inside a group box are told apart by Tag: "MAS" holds the add button,
                ' "LUPA" the search box, "BTT" the item buttons and "MNS" the remove button.
                Dim panel = Function(gb As Control, tag As String) Todos(Of TableLayoutPanel)(gb).First(Function(t) Convert.ToString(t.Tag) = tag)

                ' Alta: el «+» se ve; sin nombre se rechaza; con el nombre escrito en el buscador se crea.
                Dim btMas = Todos(Of Button)(panel(gbSoportes, "MAS")).First()
                ' The right edge falls inside the parent's client width, so the "+" button is not
                ' clipped off the screen.
                Assert.InRange(btMas.Right, 1, btMas.Parent.ClientSize.Width)
                ' The first press, with the search box empty, only prompts for the code. The name
                ' is then typed into the search box and the same button creates the support.
                Pulsar(Todos(Of Button)(panel(gbSoportes, "MAS")).First())
                Assert.True(dlg.Contiene("Introduzca el código del soporte"))
                Buscar(Of TextBox)(panel(gbSoportes, "LUPA"), "tb_buscar").Text = "SP7"
                Pulsar(Todos(Of Button)(panel(gbSoportes, "MAS")).First())
                Assert.True(dlg.Contiene("Soporte creado."))
                Dim sop = Id("SELECT id_soporte FROM DodoM_soportes WHERE id_isometrico=@p0 AND nombre='SP7' AND f_eliminar IS NULL", iso)
                ' Support buttons carry the support id in AccessibleName. Pressing one makes it
                ' the current support for the parts list and links below.
                Dim btSop = Todos(Of Button)(panel(gbSoportes, "BTT")).First(Function(b) b.AccessibleName = sop.ToString())
                Pulsar(btSop)

                ' Despiece: una pieza nueva guardada con su peso.
                Pulsar(DirectCast(Miembro(frm, "bt_añadir_pieza"), Button))
                Dim dgv = DirectCast(Miembro(frm, "dgv_despiece"), DataGridView)
                ' The new part row is edited straight in the bound DataTable rather than through
                ' grid cells. Row 0 is the one bt_añadir_pieza added.
                Dim dt = DirectCast(dgv.DataSource, DataTable)
                dt.Rows(0)("pieza") = "PERFIL HEB"
                dt.Rows(0)("peso") = 12.5D
                Pulsar(DirectCast(Miembro(frm, "bt_guardar_despiece"), Button))
                Assert.True(dlg.Contiene("Despiece guardado."))
                Assert.Equal(12.5D, Convert.ToDecimal(Bd.Escalar("SELECT peso FROM DodoM_soportes_despiece WHERE id_soporte=@p0 AND pieza='PERFIL HEB' AND f_eliminar IS NULL", sop)))

                ' Sugerir y Auto 1:1: dos uniones libres, se elige la de código parecido al soporte.
                Pulsar(DirectCast(Miembro(frm, "bt_sugerencias"), Button))
                ' Both unions of the spool are free, so both are suggested.
                Assert.Equal(2, DirectCast(Miembro(frm, "lbx_sugerencias"), ListBox).Items.Count)
                Pulsar(DirectCast(Miembro(frm, "bt_auto_casar"), Button))
                Assert.True(dlg.Contiene("Vinculado por similitud de código a U1-SP7"))
                ' IFNULL(MAX(id_union), -1) returns -1 when the support has no live link, which
                ' the removal step relies on.
                Assert.Equal(u1, Id("SELECT IFNULL(MAX(id_union),-1) FROM DodoM_soportes_union WHERE id_soporte=@p0 AND f_eliminar IS NULL", sop))

                ' Quitar y vincular a mano la unión marcada.
                Pulsar(DirectCast(Miembro(frm, "bt_quitar_union"), Button))
                Assert.Equal(-1, Id("SELECT IFNULL(MAX(id_union),-1) FROM DodoM_soportes_union WHERE id_soporte=@p0 AND f_eliminar IS NULL", sop))
                Dim gbUniones = DirectCast(Miembro(frm, "gb_uniones"), GroupBox)
                ' The union to link is marked with AccessibleDescription "1" on its button in the
                ' unions panel, found by id in AccessibleName.
                Todos(Of Button)(panel(gbUniones, "BTT")).First(Function(b) b.AccessibleName = u2.ToString()).AccessibleDescription = "1"
                Pulsar(DirectCast(Miembro(frm, "bt_asignar_union"), Button))
                Assert.True(dlg.Contiene("Unión vinculada."))
                Assert.Equal(u2, Id("SELECT IFNULL(MAX(id_union),-1) FROM DodoM_soportes_union WHERE id_soporte=@p0 AND f_eliminar IS NULL", sop))

                ' Hito Soldado de la pieza: consolida en el soporte y pasa a la producción de la unión vinculada.
                Dim dtp = Buscar(Of DateTimePicker)(frm, "dtp_produccion")
                dtp.Value = New Date(2025, 5, 14)
                dgv.ClearSelection()
                ' The milestone applies to the selected part row, so exactly row 0 is selected
                ' first.
                Filas(dgv)(0).Selected = True
                Dim btHito = Buscar(Of Button)(frm, "bt_hito_5")
                ' The milestone button is reached through OnMouseUp with left-button arguments
                ' instead of Pulsar.
                btHito.GetType().GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(btHito, {New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
                Assert.True(dlg.Contiene("Producción registrada correctamente."), String.Join(" | ", dlg.Textos))
                ' Milestone 5, matching bt_hito_5, is stored as a stage date on the support and
                ' copied as the weld date of the linked union U2.
                Assert.Equal("2025-05-14", Txt("SELECT DATE_FORMAT(f_etapa,'%Y-%m-%d') FROM DodoM_soportes_fechas_datos WHERE id_soporte=@p0 AND id_soporte_fechas=5 AND f_eliminar IS NULL", sop))
                Assert.Equal("2025-05-14", Txt("SELECT DATE_FORMAT(fecha_soldado,'%Y-%m-%d') FROM gstpr_wm_datos_produccion_union WHERE id_union=@p0 AND f_eliminar IS NULL", u2))
                ' After saving, the button shows the date as day-month-year.
                Assert.Equal("14-05-2025", btHito.Text)

                ' El soporte vinculado también a U1: el resumen suma sus kg una sola vez.
                Bd.Ejecutar("INSERT INTO DodoM_soportes_union (id_soporte, id_union, f_crear) VALUES (@p0, @p1, NOW())", sop, u1)
                Invocar(frm, "Actualizar_resumen")
                ' The support is now linked to two unions, yet Kg is 12.5 and not 25: each
                ' support's weight is counted once. The decimal point is a dot because this test
                ' does not run under es-ES.
                Assert.Equal("Soportes: 1 (vinc. 1) | Piezas: 1 | Kg: 12.5 | Uniones: 2", DirectCast(Miembro(frm, "lb_resumen"), Label).Text)

                ' Baja del soporte marcado.
                btSop = Todos(Of Button)(panel(gbSoportes, "BTT")).First(Function(b) b.AccessibleName = sop.ToString())
                btSop.AccessibleDescription = "1"
                Pulsar(Todos(Of Button)(panel(gbSoportes, "MNS")).First(Function(b) b.Name = "bt_menos"))
                Assert.NotEqual("", Txt("SELECT f_eliminar FROM DodoM_soportes WHERE id_soporte=@p0", sop))
            Finally
                frm.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "J89 Liberación de spools"
    <Fact>
    Public Sub J89_Liberacion_de_spools_recalculada_desde_marcaje()
        Dim asunto = NuevoAsunto()
        ' END method 1 at 100 % for the subject, so every countable union needs that test.
        Bd.Ejecutar("INSERT INTO dodom_especificacion_porcentaje_end (id_end, id_asunto, porcentaje, f_crear) VALUES (1, @p0, 100, NOW())", asunto)
        ' A union type flagged as counting toward welded unions.
        Dim tipo = Nuevo("gstpr_iso_tipo_union", "tipo_union, cuenta_soldadas", "BW J89", "1")
        Dim zona = Nuevo("gstpr_wm_ubicacion", "cod_ubicacion, tipo_ubicacion", "S", "Taller")
        Dim iso = Nuevo("gstpr_wm_isometricos", "id_asunto, cod_isometrico, f_crear", asunto, "ISO-J89-" & asunto, Date.Now)
        Dim tramos As New List(Of Integer), uniones As New List(Of Integer)
        ' Keeps the id of SP01's link between requirement, batch and report, so the report can be
        ' removed later.
        Dim ri = 0
        For Each sp In {"SP01", "SP02"}
            Dim tr = Nuevo("gstpr_wm_tramos", "id_isometrico, cod_tramo, f_crear", iso, sp, Date.Now)
            ' One union per spool, with union code "U" followed by the spool code.
            Dim u = Nuevo("gstpr_wm_uniones", "id_isometrico, id_tramo, cod_union, f_crear", iso, tr, "U" & sp, Date.Now)
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, id_isometrico, tipo_union, zona_trabajo, f_crear) VALUES (@p0, @p1, @p2, @p3, NOW())", u, iso, tipo, zona)
            If sp = "SP01" Then
                ' Soldada, con su Visual (100 %) en remesa e informe.
                Bd.Ejecutar("INSERT INTO gstpr_wm_datos_produccion_union (id_union, fecha_soldado, f_crear) VALUES (@p0, NOW() - INTERVAL 2 DAY, NOW())", u)
                Dim req = Nuevo("gstpr_wm_end_requeridos", "id_union, id_end, f_crear", u, 1, Date.Now)
                Dim remesa = Nuevo("gstpr_wm_end_remesas", "cod_end_remesa, id_asunto, f_crear", "REM-J89", asunto, Date.Now)
                Dim inf = Nuevo("gstpr_wm_end_informes", "cod_end_informe, id_asunto, f_crear", "VT-J89", asunto, Date.Now)
                ri = Nuevo("gstpr_wm_end_requeridos_r_i", "id_end_requerido, id_end_remesa, id_end_informe, f_crear", req, remesa, inf, Date.Now)
            End If
            tramos.Add(tr) : uniones.Add(u)
        Next
        ' Comma-separated list of the live stage ids of a spool, in ascending order, limited to
        ' rows with e_crear '1000'. IFNULL makes a spool with no stages give an empty string.
        Dim etapas = Function(tramo As Integer) Txt("SELECT IFNULL(GROUP_CONCAT(id_etapa_produccion ORDER BY id_etapa_produccion), '') FROM DodoM_tramos_fechas_datos WHERE id_tramo = @p0 AND f_eliminar IS NULL AND e_crear = '1000'", tramo)

        ' Tras una acción de marcaje sobre sus uniones: el spool soldado con su END en remesa e
        ' informe queda liberado (pintura 24 y END 25); el otro no.
        SpoolLiberacionRecalc.RecalcularTramosDesdeUniones(asunto, {uniones(0), uniones(1)}, Usuario)
        Assert.Equal("24,25", etapas(tramos(0)))
        Assert.Equal("", etapas(tramos(1)))

        ' Si el ensayo pierde su informe, la siguiente recalculación retira la etapa END y deja la de pintura.
        Bd.Ejecutar("UPDATE gstpr_wm_end_requeridos_r_i SET id_end_informe = NULL WHERE id_end_requerido_r_i = @p0", ri)
        ' Only SP01's union is passed this time. The recalculation still removes stage 25 and
        ' keeps stage 24.
        SpoolLiberacionRecalc.RecalcularTramosDesdeUniones(asunto, {uniones(0)}, Usuario)
        Assert.Equal("24", etapas(tramos(0)))
    End Sub
#End Region

#Region "J90 Configurar asunto"
    ''' <summary>Ejecuta la acción con la cultura de los usuarios (es-ES: coma decimal), como en sus equipos.</summary>
    Private Shared Sub EnEspanol(accion As Action)
        ' Saves the thread culture and restores it in Finally, so a failing test does not leave
        ' es-ES for later tests. Inside, numbers format and parse with a comma, so 7.5 shows as
        ' "7,5".
        Dim antes = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        Try
            accion()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = antes
        End Try
    End Sub

    <Fact>
    Public Sub J90_Configurar_asunto_contrato_unidades_fases_pluses()
        Dim asunto = NuevoAsunto()
        ' Each catalog value carries the subject id, so its button can be found by exact text
        ' among rows left by earlier runs.
        Dim cliente = Nuevo("clientes", "cliente", "CLIENTE J90 " & asunto)
        Dim unidad = Nuevo("DodoM_norravex_unidad", "cod_unidad, n_unidad", "UJ90" & asunto, 1)
        Dim tipo = Nuevo("DodoM_norravex_tipo_equipo", "cod_tipo_equipo", "TEJ90" & asunto)
        Dim fase = Nuevo("DodoM_norravex_fases", "cod_fase", "FJ90" & asunto)
        EnEspanol(
            Sub()
                ' The first message box gets Yes from the queue. Later ones get Yes by default.
                Using dlg As New Dialogos(DialogResult.Yes)
                    ' The permission list holds only the END-percentage form entry, and the % END
                    ' step below opens that form.
                    Dim frm As New Configurar_Asunto With {._asunto = asunto, ._auth_id = Usuario, ._id_cliente = "1", .texto_asunto = "ASUNTO J25 " & asunto,
                                                           ._permisos = New ArrayList From {"acceso_form_configurar_porcentaje_end"}}
                    frm.Show()
                    Esperar()
                    Try
                        ' Asunto elegido en su buscador (al perder el foco).
                        Dim tbAsunto = Buscar(Of TextBox)(frm, "tb_asuntos")
                        tbAsunto.Text = "(" & asunto & ") ASUNTO J25 " & asunto
                        ' The two handlers are called in the order a lost focus would trigger
                        ' them. The caption then holds the subject's name.
                        Invocar(frm, "seleccionar_asunto", tbAsunto, EventArgs.Empty)
                        Invocar(frm, "actualizar_unidad_contrato_asunto", tbAsunto, EventArgs.Empty)
                        Assert.Equal("Configurar Asunto ASUNTO J25 " & asunto, frm.Text)

                        ' Cliente y contrato: se crea y, a la segunda, se modifica tras confirmar.
                        Buscar(Of TextBox)(frm, "tb_clientes").Text = "(" & cliente & ") CLIENTE J90"
                        Buscar(Of TextBox)(frm, "tb_contratos").Text = "CTR-" & asunto
                        Buscar(Of TextBox)(frm, "tb_descripcion").Text = "Parada J90"
                        Pulsar(DirectCast(Miembro(frm, "bt_guardar"), Button))
                        Assert.True(dlg.Contiene("Contrato de cliente guardado"))
                        Buscar(Of TextBox)(frm, "tb_descripcion").Text = "Parada J90 rev.1"
                        Pulsar(DirectCast(Miembro(frm, "bt_guardar"), Button))
                        Assert.True(dlg.Contiene("Contrato de cliente actualizado"))
                        ' After the change there is exactly one live contract row, with the
                        ' revised description, client and contract code.
                        Assert.Equal(1, Id("SELECT COUNT(*) FROM DodoM_contrato_cliente WHERE id_asunto=@p0 AND f_eliminar IS NULL AND id_cliente=@p1 AND cod_contrato=@p2 AND descripcion='Parada J90 rev.1'", asunto, cliente, "CTR-" & asunto))

                        ' Pluses: fecha de inicio.
                        Buscar(Of CheckBox)(frm, "ck_inicio").Checked = True
                        Buscar(Of DateTimePicker)(frm, "dtp_inicio").Value = New Date(2025, 3, 1)
                        ' With ck_inicio ticked, bt_inicio stores the picker's date as
                        ' f_inicio_plus.
                        Pulsar(Buscar(Of Button)(frm, "bt_inicio"))
                        Assert.Equal("2025-03-01", Txt("SELECT DATE_FORMAT(f_inicio_plus,'%Y-%m-%d') FROM DodoM_contrato_cliente WHERE id_asunto=@p0 AND f_eliminar IS NULL", asunto))
                        ' Al volver a elegir el asunto, sin fin guardado, «Fin» se desmarca y la fecha de inicio guardada se queda.
                        Buscar(Of CheckBox)(frm, "ck_fin").Checked = True
                        Invocar(frm, "seleccionar_asunto", tbAsunto, EventArgs.Empty)
                        Assert.Equal(New Date(2025, 3, 1), Buscar(Of DateTimePicker)(frm, "dtp_inicio").Value.Date)

                        ' Unidad de contrato: la general elegida pasa al contrato del asunto.
                        Dim gbGen = DirectCast(Miembro(frm, "gb_unidad_contrato_generales"), GroupBox)
                        ' General unit buttons read "(id_unidad) code". After saving, the
                        ' subject's group shows the same code under the contract-unit id cu, not
                        ' the unit id.
                        Pulsar(Todos(Of Button)(gbGen).First(Function(b) b.Text = "(" & unidad & ") UJ90" & asunto))
                        Dim gbUa = DirectCast(Miembro(frm, "gb_unidad_contrato_asunto"), GroupBox)
                        Pulsar(Buscar(Of Button)(gbUa, "bt_guardar_unidad_contrato"))
                        Dim cu = Id("SELECT cu.id_contrato_unidad FROM DodoM_norravex_contrato_unidad cu JOIN DodoM_contrato_cliente c ON c.id_contrato_cliente = cu.id_contrato_cliente WHERE c.id_asunto=@p0 AND cu.id_unidad=@p1 AND cu.f_eliminar IS NULL", asunto, unidad)
                        Assert.Contains(Todos(Of Button)(gbUa), Function(b) b.Text = "(" & cu & ") UJ90" & asunto)

                        ' Fases del tipo de equipo con su peso; el total se recalcula; se elimina.
                        Dim gbFases = DirectCast(Miembro(frm, "gb_fases"), GroupBox)
                        ' Sin tipo de equipo elegido, «actualizar» avisa y el total queda en 0.
                        Pulsar(Buscar(Of Button)(gbFases, "bt_actualizar_fases"))
                        Assert.True(dlg.Contiene("No hay equipo seleccionado"))
                        ' CDec follows the current culture, here es-ES.
                        Assert.Equal(0D, CDec(Buscar(Of TextBox)(gbFases, "tb_porcentaje_total").Text))
                        Pulsar(Todos(Of Button)(DirectCast(Miembro(frm, "gb_tipos_equipos"), GroupBox)).First(Function(b) b.Text = "(" & tipo & ") TEJ90" & asunto))
                        Pulsar(Todos(Of Button)(DirectCast(Miembro(frm, "gb_fases_generales"), GroupBox)).First(Function(b) b.Text = "(" & fase & ") FJ90" & asunto))
                        Buscar(Of TextBox)(gbFases, "tb_peso_fase_nueva").Text = "25"
                        ' A weight typed as 25 is stored as 0.25, with order 1 for the first phase
                        ' of the type. The total box shows 25 again, and formatting with "0"
                        ' removes any decimals it shows.
                        Pulsar(Buscar(Of Button)(gbFases, "bt_guardar_fases"))
                        Dim fte = Id("SELECT id_fase_tipo_equipo FROM DodoM_norravex_fases_tipo_equipo WHERE id_asunto=@p0 AND id_tipo_equipo=@p1 AND id_fase=@p2 AND f_eliminar IS NULL AND peso=0.25 AND orden=1", asunto, tipo, fase)
                        Assert.Equal("25", Decimal.Parse(Buscar(Of TextBox)(gbFases, "tb_porcentaje_total").Text).ToString("0"))
                        ' The saved phase's button reads "(id_fase_tipo_equipo) code". Selecting
                        ' it is what bt_eliminar_fases deletes.
                        Pulsar(Todos(Of Button)(gbFases).First(Function(b) b.Text = "(" & fte & ") FJ90" & asunto))
                        Pulsar(Buscar(Of Button)(gbFases, "bt_eliminar_fases"))
                        Assert.True(dlg.Contiene("Se ha eliminado la fase indicada"), String.Join(" | ", dlg.Textos))
                        Assert.NotEqual("", Txt("SELECT f_eliminar FROM DodoM_norravex_fases_tipo_equipo WHERE id_fase_tipo_equipo=@p0", fte))

                        ' % END: abre la configuración de porcentajes del asunto (J41).
                        Pulsar(Buscar(Of Button)(frm, "bt_porcentaje_end_asunto"))
                        ' Single checks that exactly one window opened, and _asunto checks that it
                        ' received the current subject.
                        Dim pe = Application.OpenForms.OfType(Of Configurar_Porcentaje_End)().Single()
                        Assert.Equal(asunto, pe._asunto)
                        pe.Close()

                        ' Caja de asunto vacía: al perder el foco no cae el programa y Guardar da su propio aviso.
                        tbAsunto.Text = ""
                        ' The handler is called with the empty box, as a lost focus would call it.
                        ' Saving afterwards shows a notice instead of throwing.
                        Invocar(frm, "actualizar_unidad_contrato_asunto", tbAsunto, EventArgs.Empty)
                        Pulsar(DirectCast(Miembro(frm, "bt_guardar"), Button))
                        Assert.True(dlg.Contiene("Proceso cancelado"))
                    Finally
                        frm.Close()
                    End Try
                End Using
            End Sub)
    End Sub
#End Region

#Region "J91–J92 Órdenes de trabajo"
    Private Shared Function AbrirOt(asunto As Integer) As Configurar_ot
        ' The permission list holds only the OT-by-contract results entry, which J92 opens through
        ' bt_buscar.
        Dim frm As New Configurar_ot With {._asunto = asunto, ._auth_id = Usuario, ._id_cliente = "1",
                                           ._permisos = New ArrayList From {"acceso_form_resultado_ot_por_contrato"}}
        frm.Show()
        Esperar()
        Return frm
    End Function

    ''' <summary>Crea la OT como el usuario: «New», el número y guardar (confirmando con Aceptar).</summary>
    Private Shared Function CrearOt(frm As Configurar_ot, cod As String, dlg As Dialogos) As Integer
        Buscar(Of CheckBox)(frm, "ck_new").Checked = True
        Buscar(Of TextBox)(frm, "tb_ot").Text = cod
        ' OK is queued just before saving so the confirmation box gets it instead of the default
        ' Yes. Because the queue is first-in first-out, any box shown earlier in the same click
        ' would take it.
        dlg.Respuestas.Enqueue(DialogResult.OK)
        Pulsar(Buscar(Of Button)(frm, "bt_guardar"))
        ' The new OT is found by its code among live rows, so the codes must be unique per test.
        Return Id("SELECT id_ot FROM DodoM_ots WHERE cod_ot=@p0 AND f_eliminar IS NULL", cod)
    End Function

    <Fact>
    Public Sub J91_Ordenes_de_trabajo_crear_fechas_datos_cliente_y_eliminar()
        Dim asunto = NuevoAsunto()
        Nuevo("DodoM_contrato_cliente", "id_asunto, id_cliente, cod_contrato", asunto, 1, "CTR-" & asunto)
        ' La versión anterior del contrato que deja Configurar_Asunto al modificarlo (f_eliminar): Load no debe cerrar el programa.
        Nuevo("DodoM_contrato_cliente", "id_asunto, id_cliente, cod_contrato, f_eliminar", asunto, 1, "CTR-" & asunto, Date.Now)
        Dim sup = Nuevo("gstpr_prod_supervisores", "cod_supervisor, supervisor", "S" & asunto, "SUPERVISOR J91")
        Using dlg As New Dialogos()
            Dim frm = AbrirOt(asunto)
            Try
                ' Sin número se rechaza.
                Buscar(Of CheckBox)(frm, "ck_new").Checked = True
                Pulsar(Buscar(Of Button)(frm, "bt_guardar"))
                Assert.True(dlg.Contiene("Introduzca un número de ot"))
                Dim ot = CrearOt(frm, "OT-" & asunto, dlg)
                Assert.True(dlg.Contiene("Se ha creado la/el Ot indicada/o"))
                ' A new OT starts with index 1, kind "Ot" and state 1.
                Assert.Equal("1|Ot|1", Txt("SELECT CONCAT(indice,'|',ot_tnp,'|',id_ot_t_estado) FROM DodoM_ots WHERE id_ot=@p0", ot))
                ' El cuadro queda con la OT creada y el botón de orden con su último índice; se abre.
                Dim btOrden = Buscar(Of Button)(frm, "bt_orden")
                Assert.Equal("(" & ot & ") 1", btOrden.Text)
                ' Un código a medio escribir, que no es de ninguna OT viva, deja el botón como estaba.
                Buscar(Of TextBox)(frm, "tb_ot").Text = "(" & ot & ") OT-"
                Assert.Equal("(" & ot & ") 1", btOrden.Text)
                ' La consulta que modificar_tag_orden_ot deja en el botón lista los índices de la OT.
                Dim fn As New Funciones(asunto.ToString(), Usuario, "1")
                ' modificar_tag_orden_ot puts a query in the button's Tag. consulta_lista_string
                ' runs it, giving one "(id) index" entry for an OT with a single index.
                Assert.Equal({"(" & ot & ") 1"}, fn.consulta_lista_string(fn.modificar_tag_orden_ot("OT-" & asunto).Tag).ToArray())
                ' Ejecutado en dos líneas del preciario (2 × 12 + 1 × 30): «Datos Economicos» da el total de la OT.
                Bd.Ejecutar("INSERT INTO DodoM_norravex_ce_ejecutado (id_ot, id_preciario, c_ejecutado) VALUES (@p0, @p1, 2), (@p0, @p2, 1)", ot, Nuevo("gstpr_prod_preciario", "linea, id_asunto, precio_unitario", "71", asunto, 12), Nuevo("gstpr_prod_preciario", "linea, id_asunto, precio_unitario", "72", asunto, 30))
                Pulsar(btOrden)
                ' Opening the OT through bt_orden fills tb_ejecutado with the executed amount, 54.
                Assert.Equal(54D, CDec(Buscar(Of TextBox)(frm, "tb_ejecutado").Text))

                ' Fechas: inicio (en curso), fin (terminada) y «continua» quita el fin.
                Buscar(Of DateTimePicker)(frm, "dtp_fechas").Value = New Date(2025, 4, 7)
                Pulsar(Buscar(Of Button)(frm, "bt_inicio"))
                ' A start date moves the OT to state 2. The end date below moves it to 3, and
                ' bt_continua then clears the end date.
                Assert.Equal("2025-04-07|2", Txt("SELECT CONCAT(DATE_FORMAT(f.f_inicio,'%Y-%m-%d'),'|',o.id_ot_t_estado) FROM DodoM_ots_fechas f JOIN DodoM_ots o ON o.id_ot=f.id_ot WHERE f.id_ot=@p0 AND f.f_eliminar IS NULL", ot))
                Buscar(Of DateTimePicker)(frm, "dtp_fechas").Value = New Date(2025, 4, 30)
                Pulsar(Buscar(Of Button)(frm, "bt_fin"))
                Assert.Equal("2025-04-30|3", Txt("SELECT CONCAT(DATE_FORMAT(f.f_fin,'%Y-%m-%d'),'|',o.id_ot_t_estado) FROM DodoM_ots_fechas f JOIN DodoM_ots o ON o.id_ot=f.id_ot WHERE f.id_ot=@p0 AND f.f_eliminar IS NULL", ot))
                ' tb_fin is parsed with the current culture because the form writes it that way.
                Assert.Equal(New Date(2025, 4, 30), Date.Parse(Buscar(Of TextBox)(frm, "tb_fin").Text, Globalization.CultureInfo.CurrentCulture))
                Pulsar(Buscar(Of Button)(frm, "bt_continua"))
                Assert.Equal("", Txt("SELECT IFNULL(f_fin,'') FROM DodoM_ots_fechas WHERE id_ot=@p0 AND f_eliminar IS NULL", ot))

                ' Datos que pide el cliente: tag, supervisor, descripción, contrato de certificación.
                Buscar(Of TextBox)(frm, "tb_tag").Text = "TAG-91"
                Buscar(Of TextBox)(frm, "tb_descripcion").Text = "Cambio de válvula"
                ' Supervisor boxes take "(id) code, name". The contract box holds the subject id
                ' in its parentheses, and that id is what contrato_certificacion stores.
                Buscar(Of TextBox)(frm, "tb_supervisor").Text = "(" & sup & ") S" & asunto & ", SUPERVISOR J91"
                Buscar(Of TextBox)(frm, "tb_contrato_certificacion").Text = "(" & asunto & ") CTR-" & asunto
                Pulsar(Buscar(Of Button)(frm, "bt_guardar_datos_requeridos"))
                Assert.Equal("TAG-91|" & sup & "|Cambio de válvula|" & asunto, Txt("SELECT CONCAT(tag,'|',id_supervisor,'|',descripcion,'|',contrato_certificacion) FROM DodoM_ots_datos_cliente WHERE id_ot=@p0 AND f_eliminar IS NULL", ot))

                ' Eliminar la OT abierta.
                Pulsar(Buscar(Of Button)(frm, "bt_eliminar"))
                Assert.True(dlg.Contiene("La ot seleccionada se ha eliminado"))
                ' The OT row stays, with its deletion date set.
                Assert.NotEqual("", Txt("SELECT IFNULL(f_eliminar,'') FROM DodoM_ots WHERE id_ot=@p0", ot))

                ' La primera Tnp del asunto lleva el número 1.
                Buscar(Of RadioButton)(frm, "rb_tnp").Checked = True
                ' With the Tnp option chosen, CrearOt creates a Tnp, and the first one of the
                ' subject gets number 1.
                Assert.Equal("1", Txt("SELECT IFNULL(numero_tnp,'') FROM DodoM_ots_tnps WHERE id_ot=@p0", CrearOt(frm, "TNP-" & asunto, dlg)))
                ' Una orden sin fila de estado: guardar su fecha de inicio deja también su estado.
                Dim tnp = Id("SELECT id_ot FROM DodoM_ots WHERE cod_ot=@p0 AND f_eliminar IS NULL", "TNP-" & asunto)
                ' Removing the state rows checks that saving the start date creates a state row as
                ' well as updating the OT.
                Bd.Ejecutar("DELETE FROM DodoM_ots_estados WHERE id_ot=@p0", tnp)
                Buscar(Of DateTimePicker)(frm, "dtp_fechas").Value = New Date(2025, 5, 5)
                Pulsar(Buscar(Of Button)(frm, "bt_inicio"))
                ' Both the OT's own state and its new state row read 2.
                Assert.Equal("2|2", Txt("SELECT CONCAT(o.id_ot_t_estado,'|',e.id_ot_t_estado) FROM DodoM_ots o JOIN DodoM_ots_estados e ON e.id_ot=o.id_ot AND e.f_eliminar IS NULL WHERE o.id_ot=@p0", tnp))
            Finally
                frm.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub J92_Documento_de_ot_en_la_carpeta_del_contrato_y_ots_por_contrato()
        Dim asunto = NuevoAsunto()
        ' The contract code contains a slash, which cannot go into a folder name.
        Nuevo("DodoM_contrato_cliente", "id_asunto, id_cliente, cod_contrato", asunto, 1, "CTR/" & asunto)
        ' Copia eliminada del contrato (la que deja Configurar_Asunto al modificarlo): el documento no va a su carpeta.
        Nuevo("DodoM_contrato_cliente", "id_asunto, id_cliente, cod_contrato, f_eliminar", asunto, 1, "CTR/" & asunto & "-V0", Date.Now)
        Using dlg As New Dialogos()
            Dim frm = AbrirOt(asunto)
            Try
                Dim ot = CrearOt(frm, "OT92-" & asunto, dlg)
                Pulsar(Buscar(Of Button)(frm, "bt_orden"))
                ' Documento: se elige el fichero y se copia a la carpeta del contrato y la OT en la unidad compartida.
                Dim origen = Path.Combine(Path.GetTempPath(), "oferta_" & asunto & ".pdf")
                File.WriteAllText(origen, "oferta " & asunto)
                Buscar(Of TextBox)(frm, "tb_observaciones").Text = "Oferta firmada"
                ' Cancelar el diálogo de fichero no guarda nada.
                dlg.Manejador = Sub(f) f.DialogResult = DialogResult.Cancel
                Pulsar(Buscar(Of Button)(frm, "bt_añadir_documento"))
                Assert.Equal(0, Id("SELECT COUNT(*) FROM DodoM_norravex_documentacion WHERE id_ot=@p0", ot))
                dlg.Manejador = Sub(f)
                                    If f.GetType().Name <> "MessageBoxForm" Then ElegirFichero(f, origen)
                                End Sub
                Pulsar(Buscar(Of Button)(frm, "bt_añadir_documento"))
                ' The copy finishes after the click returns, so the test waits for the notice.
                Esperar(Function() dlg.Contiene("Documento guardado"))
                dlg.Manejador = Nothing
                ' In the expected folder, the slash of the live contract code becomes an
                ' underscore, and the OT folder is its code followed by "_1", the OT index.
                Dim destino = "\\nas.example\Parada\3.- Produccion\3_1 Control de Costes\Certificaciones\CTR_" & asunto & "\OT92-" & asunto & "_1\\" & "oferta_" & asunto & ".pdf"
                Assert.Equal("oferta " & asunto, File.ReadAllText(destino))
                Assert.Equal("Oferta firmada", Txt("SELECT observaciones FROM DodoM_norravex_documentacion WHERE id_ot=@p0 AND cod_documento=@p1", ot, "oferta_" & asunto & ".pdf"))
                ' The copy on the share is removed so repeated runs do not pile up files.
                File.Delete(destino)

                ' Buscar OTs por contrato: el código escrito se busca en todas las OTs.
                Buscar(Of CheckBox)(frm, "ck_new").Checked = True
                Buscar(Of TextBox)(frm, "tb_ot").Text = "OT92-" & asunto
                ' With «New» ticked and a code typed, bt_buscar opens the OT-by-contract results
                ' window instead of opening an OT.
                Pulsar(Buscar(Of Button)(frm, "bt_buscar"))
                Dim res = Application.OpenForms.OfType(Of Resultado_ot_por_contrato)().Single()
                Esperar()
                ' Exactly one row matches the code, and its subject cell shows the name
                ' NuevoAsunto gave it.
                Dim fila = Filas(Buscar(Of DataGridView)(res, "dtg_ot_contrato")).Single()
                Assert.Equal(ot, Convert.ToInt32(fila.Cells("id_ot").Value))
                Assert.Equal("ASUNTO J25 " & asunto, fila.Cells("asunto").Value)
                res.Close()
            Finally
                frm.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "J93–J96 Partes de horas"
    Private Class Partes
        ''' <summary>
        ''' Ids created by NuevosPartes. TextoJefe and TextoOperario are the matching search-box
        ''' texts.
        ''' </summary>
        Public Asunto, Jefe, Operario, Ot, Subasunto As Integer
        ''' <summary>«(código) APELLIDOS, NOMBRE», como los listan los buscadores de empleados.</summary>
        Public TextoJefe, TextoOperario As String
    End Class

    ''' <summary>Asunto con subasunto y OT, y dos empleados de alta (jefe de equipo y operario).</summary>
    Private Shared Function NuevosPartes() As Partes
        Dim p As New Partes With {.Asunto = NuevoAsunto()}
        p.Subasunto = Nuevo("subasuntos", "id_asunto, subasunto, nombre_subasunto", p.Asunto, "SA1", "Montaje J93")
        ' The OT is created with index 1, which is why forms show it as "OT93-…-1".
        p.Ot = Nuevo("DodoM_ots", "cod_ot, indice, id_asunto, ot_tnp, id_ot_t_estado", "OT93-" & p.Asunto, 1, p.Asunto, "Ot", 1)
        p.Jefe = Nuevo("empleados", "nombre, apellidos, nombre_completo", "ANA", "JEFA " & p.Asunto, "JEFA " & p.Asunto & ", ANA")
        p.Operario = Nuevo("empleados", "nombre, apellidos, nombre_completo", "LUIS", "OPERARIO " & p.Asunto, "OPERARIO " & p.Asunto & ", LUIS")
        p.TextoJefe = "(" & p.Jefe & ") JEFA " & p.Asunto & ", ANA"
        p.TextoOperario = "(" & p.Operario & ") OPERARIO " & p.Asunto & ", LUIS"
        ' Empleados de alta en un centro de cotización de la empresa 1 (los que lista el buscador de empleados).
        Bd.Ejecutar("INSERT IGNORE INTO empresas (id_empresa, empresa, cod_empresa) VALUES (1, 'EMPRESA 1', 'E1')")
        Dim centro = Nuevo("centros_cotizacion", "centro_cotizacion, cod_empresa", "CC J93", Txt("SELECT cod_empresa FROM empresas WHERE id_empresa = 1"))
        Dim ct = Nuevo("centros_trabajo", "centro_trabajo, cod_empresa", "CT J93", Txt("SELECT cod_empresa FROM empresas WHERE id_empresa = 1"))
        ' An 8-hour agreement maximum for day type 1 in the work centre, over a span that covers
        ' every test date.
        Bd.Ejecutar("INSERT INTO horas_convenio (hora_max, id_centro_trabajo, id_tipo_dia, tipo_agrupacion, f_ini, f_fin) VALUES ('8', @p0, 1, 'Convencionales', '2020-01-01', '2030-12-31')", ct)
        For Each e In {p.Jefe, p.Operario}
            ' Both employees get a contract in the company's contribution centre, linked to the
            ' same work centre, which is what makes them listed and gives their 8-hour maximum.
            Dim hc = Nuevo("historico_contratos", "cod_empleado, d_i, f_alta, id_centro_cotizacion", e, "D", New Date(2020, 1, 1), centro)
            Bd.Ejecutar("INSERT INTO contratos_centros_trabajo (id_historico_contrato, f_inicio, id_centro_trabajo) VALUES (@p0, '2020-01-01', @p1)", hc, ct)
        Next
        Return p
    End Function

    Private Shared Function AbrirHoras(p As Partes) As HorasEmpleados
        ' orden_trabajo "#" and the two permissions are set before Show. The permissions cover the
        ' employee-data and approval windows that J94 and J95 open.
        Dim frm As New HorasEmpleados With {._asunto = p.Asunto, ._auth_id = Usuario, ._id_cliente = "1", .orden_trabajo = "#",
                                            ._permisos = New ArrayList From {"acceso_form_datosempleados", "acceso_form_aprobarpartes"}}
        frm.Show()
        ' The employee list loads on a background worker. Until it finishes, the search boxes have
        ' nothing to match, so the test waits for IsBusy to turn False.
        Dim worker = DirectCast(Miembro(frm, "Cargar_empleados_worker"), ComponentModel.BackgroundWorker)
        Esperar(Function() Not worker.IsBusy)
        Esperar()
        Return frm
    End Function

    ''' <summary>Parte del día con el jefe de equipo y el operario, 8 h normales (u otras) en la OT y el subasunto.</summary>
    Private Shared Function GuardarParte(frm As HorasEmpleados, p As Partes, dia As Date, Optional horas As Decimal = 8) As Integer
        ' Sets the day, selects the team leader and then the worker, sets the hours and the OT
        ' text with its "-1" index, and saves. PerformClick raises Click through the button's
        ' normal path.
        Ctl(Of DateTimePicker)(frm, "dtp_fecha").Value = dia
        Ctl(Of TextBox)(frm, "tb_empleado").Text = p.TextoJefe
        Ctl(Of Button)(frm, "bt_sel_jefe_equipo").PerformClick()
        Ctl(Of TextBox)(frm, "tb_empleado").Text = p.TextoOperario
        Ctl(Of Button)(frm, "bt_sel_empleado").PerformClick()
        Ctl(Of NumericUpDown)(frm, "nud_n").Value = horas
        Buscar(Of TextBox)(frm, "tb_orden_trabajo").Text = "(" & p.Ot & ") OT93-" & p.Asunto & "-1"
        Ctl(Of Button)(frm, "bt_guardar").PerformClick()
        ' Returns the team leader's newest live report. After duplicates or further saves, that is
        ' the most recent one, not necessarily this day's.
        Return Id("SELECT MAX(id_parte) FROM DodoM_partes_horas WHERE responsable=@p0 AND f_eliminar IS NULL", p.Jefe)
    End Function

    <Fact>
    Public Sub J93_Parte_diario_de_horas_guardar_modificar_duplicar_y_eliminar()
        EnEspanol(
            Sub()
                Dim p = NuevosPartes()
                ' Una operaria cuyo contrato empieza en julio: el día 12 no tiene contrato.
                Dim eva = Nuevo("empleados", "nombre, apellidos, nombre_completo", "EVA", "JULIO " & p.Asunto, "JULIO " & p.Asunto & ", EVA")
                ' Eva has a contract in the worker's contribution centre starting in July, and no
                ' work-centre row.
                Nuevo("historico_contratos", "cod_empleado, d_i, f_alta, id_centro_cotizacion", eva, "D", New Date(2025, 7, 1), Id("SELECT id_centro_cotizacion FROM historico_contratos WHERE cod_empleado=@p0", p.Operario))
                Using dlg As New Dialogos()
                    Dim frm = AbrirHoras(p)
                    Try
                        Dim parte = GuardarParte(frm, p, New Date(2025, 6, 10))
                        Assert.True(dlg.Contiene("Se han insertado 1 registros"), String.Join(" | ", dlg.Textos))
                        Assert.Equal("2025-06-10|1", Txt("SELECT CONCAT(DATE_FORMAT(p.fecha,'%Y-%m-%d'),'|',e.id_tipo_estado) FROM DodoM_partes_horas p JOIN DodoM_estados_parte e ON e.id_parte=p.id_parte AND e.f_eliminar IS NULL WHERE p.id_parte=@p0", parte))
                        ' The line holds OT, sub-subject, hour type 1 (normal) and 8 hours for the
                        ' worker.
                        Assert.Equal(p.Ot & "|" & p.Subasunto & "|1|8", Txt("SELECT CONCAT(id_ot,'|',id_subasunto,'|',id_tipo_hora,'|',CAST(hr AS DECIMAL(10,0))) FROM DodoM_partes_horas_datos WHERE id_parte=@p0 AND cod_empleado=@p1 AND f_eliminar IS NULL", parte, p.Operario))
                        Dim resumen = Ctl(Of DataGridView)(frm, "dgv_resumen")
                        Assert.Equal(1, Filas(resumen).Count)

                        ' Modificar las horas de la línea elegida en el resumen.
                        resumen.ClearSelection()
                        ' Only the selected summary line is changed by bt_modificar_horas.
                        Filas(resumen)(0).Selected = True
                        Ctl(Of NumericUpDown)(frm, "nud_n").Value = 6
                        Ctl(Of Button)(frm, "bt_modificar_horas").PerformClick()
                        Assert.True(dlg.Contiene("Se ha modificado la horas"))
                        Assert.Equal("6", Txt("SELECT CAST(hr AS DECIMAL(10,0)) FROM DodoM_partes_horas_datos WHERE id_parte=@p0 AND cod_empleado=@p1 AND f_eliminar IS NULL", parte, p.Operario))

                        ' Desglose de la OT del día: las horas por empleado.
                        Ctl(Of Button)(frm, "bt_desglose_ot").PerformClick()
                        ' After the breakdown, the summary grid holds one row per employee of the
                        ' OT that day: only the worker.
                        Assert.Equal(p.Operario, Convert.ToInt32(Filas(resumen).Single().Cells("cod_empleado").Value))

                        ' Duplicarlo en su propio día, con el texto que la lista pone en la caja, se rechaza.
                        Buscar(Of TextBox)(frm, "tb_parte_trabajo").Text = "(" & parte & ") Parte dia 2025-06-10"
                        Ctl(Of DateTimePicker)(frm, "dtp_fecha").Value = New Date(2025, 6, 10)
                        Ctl(Of Button)(frm, "bt_duplicar_parte").PerformClick()
                        Assert.True(dlg.Contiene("No puede duplicar el mismo parte en el mismo día"))
                        ' The rejected duplicate writes nothing: the leader still has one live
                        ' report on that day.
                        Assert.Equal(1, Id("SELECT COUNT(*) FROM DodoM_partes_horas WHERE responsable=@p0 AND f_eliminar IS NULL AND DATE(fecha)='2025-06-10'", p.Jefe))

                        ' Duplicar el parte elegido en la lista a otro día (anterior: la lista pone primero el de origen).
                        Dim tbParte = Buscar(Of TextBox)(frm, "tb_parte_trabajo")
                        tbParte.Text = "(" & parte & ") Parte dia 2025-06-10 00:00:00"
                        Ctl(Of DateTimePicker)(frm, "dtp_fecha").Value = New Date(2025, 6, 9)
                        Ctl(Of Button)(frm, "bt_duplicar_parte").PerformClick()
                        Assert.True(dlg.Contiene("Parte Duplicado"))
                        Dim copia = Id("SELECT MAX(id_parte) FROM DodoM_partes_horas WHERE responsable=@p0 AND f_eliminar IS NULL AND DATE(fecha)='2025-06-09'", p.Jefe)
                        ' The copy carries the line with its modified 6 hours.
                        Assert.Equal("6", Txt("SELECT CAST(hr AS DECIMAL(10,0)) FROM DodoM_partes_horas_datos WHERE id_parte=@p0 AND cod_empleado=@p1 AND f_eliminar IS NULL", copia, p.Operario))
                        ' Las horas que se guardan después van a la copia, no al parte de origen.
                        Ctl(Of NumericUpDown)(frm, "nud_n").Value = 2
                        Ctl(Of Button)(frm, "bt_guardar").PerformClick()
                        ' "1|2": the original keeps its single line, while the copy now has the
                        ' copied line plus the new 2-hour line.
                        Assert.Equal("1|2", Txt("SELECT CONCAT((SELECT COUNT(*) FROM DodoM_partes_horas_datos WHERE id_parte=@p0 AND f_eliminar IS NULL),'|',(SELECT COUNT(*) FROM DodoM_partes_horas_datos WHERE id_parte=@p1 AND f_eliminar IS NULL))", parte, copia))

                        ' Eliminar el parte duplicado (con confirmación).
                        Buscar(Of TextBox)(frm, "tb_parte_trabajo").Text = "(" & copia & ") Parte dia 2025-06-09 00:00:00"
                        ' The confirmation is answered Yes by default. Deleting removes the
                        ' report's lines and sets the report's own f_eliminar.
                        Ctl(Of Button)(frm, "bt_eliminar_parte").PerformClick()
                        Assert.Equal(0, Id("SELECT COUNT(*) FROM DodoM_partes_horas_datos WHERE id_parte=@p0 AND f_eliminar IS NULL", copia))
                        Assert.NotEqual("", Txt("SELECT IFNULL(f_eliminar,'') FROM DodoM_partes_horas WHERE id_parte=@p0", copia))

                        ' Horas con decimales: 7,5 se guardan y se suman como 7,5.
                        Dim medio = GuardarParte(frm, p, New Date(2025, 6, 12), 7.5D)
                        ' The sum of the worker's lines must be exactly 7.5, with no rounding to 7
                        ' or 8 under the es-ES comma.
                        Assert.Equal(7.5D, Convert.ToDecimal(Escalar("SELECT SUM(hr) FROM DodoM_partes_horas_datos WHERE id_parte=@p0 AND cod_empleado=@p1 AND f_eliminar IS NULL", medio, p.Operario)))

                        ' Sin contrato ese día no hereda el máximo ni las horas del operario anterior: sus 4 h son extra.
                        Ctl(Of TextBox)(frm, "tb_empleado").Text = "(" & eva & ") JULIO " & p.Asunto & ", EVA"
                        Ctl(Of Button)(frm, "bt_sel_empleado").PerformClick()
                        Ctl(Of NumericUpDown)(frm, "nud_n").Value = 4
                        Ctl(Of Button)(frm, "bt_guardar").PerformClick()
                        ' Eva has a single line, so GROUP_CONCAT gives one pair: hour type 2 with
                        ' 4 hours.
                        Assert.Equal("2|4", Txt("SELECT GROUP_CONCAT(CONCAT(id_tipo_hora,'|',CAST(hr AS DECIMAL(10,0)))) FROM DodoM_partes_horas_datos WHERE cod_empleado=@p0 AND f_eliminar IS NULL", eva))

                        ' Copiar una línea con otro tipo de hora: id_tipo_hora es parte del nombre id_tipo_hora_cliente.
                        Dim fc As New Funciones(p.Asunto, Usuario, "1")
                        Dim otra As New DataTable
                        otra.Columns.Add("id_tipo_hora")
                        otra.Rows.Add(2)
                        ' The DataTable gives values to override in the copied row. Here only
                        ' id_tipo_hora changes to 2, and every other column, the 6 hours included,
                        ' comes from the first report's line.
                        Dim linea = fc.duplicar_registro_tabla(otra, "DodoM_partes_horas_datos", "id_parte_datos", Id("SELECT id_parte_datos FROM DodoM_partes_horas_datos WHERE id_parte=@p0 AND f_eliminar IS NULL", parte))
                        Assert.Equal("2|6", Txt("SELECT CONCAT(id_tipo_hora,'|',CAST(hr AS DECIMAL(10,0))) FROM DodoM_partes_horas_datos WHERE id_parte_datos=@p0", linea))
                        ' Un valor de hora (time) o de marca de tiempo (timestamp) conserva la hora del día.
                        Assert.Equal("'10:30:00'|'2025-06-09 10:30:00'", fc.convertir_dato("10:30:00", "time") & "|" & fc.convertir_dato("2025-06-09 10:30:00", "timestamp"))
                    Finally
                        frm.Close()
                    End Try
                End Using
            End Sub)
    End Sub
#End Region

#Region "J94–J96 Categoría, aprobación y presencia"
    Private Shared Sub ClicRaton(c As Control)
        ' Raises MouseClick with left-button arguments, for controls handled on MouseClick rather
        ' than Click, which Pulsar would not reach.
        c.GetType().GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub J94_Categoria_de_cliente_del_empleado()
        EnEspanol(
            Sub()
                Dim p = NuevosPartes()
                ' Two customer categories of client 1, one Directo and one Indirecto, to switch
                ' between.
                Dim cat = Nuevo("gstpr_prod_categorias_clientes", "categoria_cliente, tipo_m_obra, id_cliente", "OFICIAL J94", "Directo", 1)
                Dim peon = Nuevo("gstpr_prod_categorias_clientes", "categoria_cliente, tipo_m_obra, id_cliente", "PEON J94", "Indirecto", 1)
                Using dlg As New Dialogos()
                    Dim frm = AbrirHoras(p)
                    Try
                        Ctl(Of TextBox)(frm, "tb_empleado").Text = p.TextoOperario
                        Ctl(Of Button)(frm, "bt_sel_empleado").PerformClick()
                        ' Sin categoría en el asunto, el botón de datos del empleado sale en rojo.
                        Dim gb = Buscar(Of GroupBox)(frm, p.Operario.ToString())
                        Dim btDatos = Buscar(Of Button)(gb, "bt_datos_empleado")
                        Assert.Equal(Color.Red, btDatos.BackColor)
                        btDatos.PerformClick()
                        Dim de = Application.OpenForms.OfType(Of DatosEmpleados)().Single()
                        Esperar()
                        ' Category buttons are named by category id. Clicking one stores the
                        ' employee's category for the subject and closes the window, as IsDisposed
                        ' confirms.
                        ClicRaton(Todos(Of Button)(de).Single(Function(b) b.Name = cat.ToString()))
                        Assert.Equal(cat, Id("SELECT id_categoria_cliente FROM DodoM_categoria_cliente_asunto WHERE cod_empleado=@p0 AND id_asunto=@p1 AND f_eliminar IS NULL", p.Operario, p.Asunto))
                        Assert.Equal(SystemColors.Control, btDatos.BackColor)
                        Assert.True(de.IsDisposed)
                        ' Pasa a PEON (Indirecto): al volver a añadirlo, «Grabar» sigue la categoría viva.
                        btDatos.PerformClick()
                        Esperar()
                        ClicRaton(Todos(Of Button)(Application.OpenForms.OfType(Of DatosEmpleados)().Single()).Single(Function(b) b.Name = peon.ToString()))
                        ' The employee's group box is removed and the worker is selected again, so
                        ' a fresh box is read below.
                        Buscar(Of Button)(gb, "bt_eliminar").PerformClick()
                        Ctl(Of TextBox)(frm, "tb_empleado").Text = p.TextoOperario
                        Ctl(Of Button)(frm, "bt_sel_empleado").PerformClick()
                        Assert.False(Buscar(Of CheckBox)(Buscar(Of GroupBox)(frm, p.Operario.ToString()), "ck").Checked)
                    Finally
                        frm.Close()
                    End Try
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub J95_Aprobar_y_cerrar_parte_y_pasarlo_a_Nobita()
        EnEspanol(
            Sub()
                Dim p = NuevosPartes()
                Using dlg As New Dialogos()
                    Dim horas = AbrirHoras(p)
                    Dim parte As Integer
                    ' Starts at 0 so the cleanup in Finally has a value even if the test fails
                    ' before the group row is created.
                    Dim grupo As Integer = 0
                    Try
                        parte = GuardarParte(horas, p, New Date(2025, 6, 12))
                        ' Un parte cuya única línea se quitó no queda pendiente de aprobar.
                        Dim vacio = Nuevo("DodoM_partes_horas", "fecha, responsable, e_crear", New Date(2025, 6, 13), p.Jefe, Usuario)
                        Nuevo("DodoM_estados_parte", "id_parte, id_tipo_estado", vacio, 1)
                        ' The report's only line is already deleted (f_eliminar is Now), so it
                        ' must not count as pending.
                        Nuevo("DodoM_partes_horas_datos", "id_parte, cod_empleado, id_ot, id_subasunto, id_tipo_hora, hr, hcl, f_eliminar", vacio, p.Operario, p.Ot, p.Subasunto, 1, 8, 8, Now)
                        ' El parte de un compañero que ya salió del grupo del usuario no se le muestra.
                        grupo = Nuevo("DodoM_grupos_empleados", "cod_empleado, agrup_ver_partes", Usuario, "J95-" & p.Asunto)
                        Nuevo("DodoM_grupos_empleados", "cod_empleado, agrup_ver_partes, f_eliminar", p.Operario, "J95-" & p.Asunto, Now)
                        Dim ajeno = Nuevo("DodoM_partes_horas", "fecha, responsable, e_crear", New Date(2025, 6, 14), p.Operario, p.Operario)
                        Nuevo("DodoM_estados_parte", "id_parte, id_tipo_estado", ajeno, 1)
                        Nuevo("DodoM_partes_horas_datos", "id_parte, cod_empleado, id_ot, id_subasunto, id_tipo_hora, hr, hcl", ajeno, p.Operario, p.Ot, p.Subasunto, 1, 8, 8)
                        ' «Aprobar / Cerrar» abre la aprobación de partes.
                        Ctl(Of Button)(horas, "bt_aprobar_cerrar").PerformClick()
                        Dim ap = Application.OpenForms.OfType(Of AprobarPartes)().Single()
                        Esperar()
                        ' Pending reports are buttons inside gb_partes_ptes, named by report id.
                        Dim pendientes = Ctl(Of GroupBox)(ap, "gb_partes_ptes")
                        Assert.DoesNotContain(Todos(Of Button)(pendientes), Function(b) b.Name = vacio.ToString())
                        Assert.DoesNotContain(Todos(Of Button)(pendientes), Function(b) b.Name = ajeno.ToString())
                        ' Cerrar sin aprobar se rechaza.
                        ClicRaton(Todos(Of Button)(pendientes).Single(Function(b) b.Name = parte.ToString()))
                        Ctl(Of Button)(ap, "bt_cerrar").PerformClick()
                        Assert.True(dlg.Contiene("El parte tiene que ser aprobado antes de cerrarlo."))
                        Ctl(Of Button)(ap, "bt_aprobar").PerformClick()
                        Assert.True(dlg.Contiene("El parte está aprobado."))
                        ' Approving sets the report's live state to 2. Closing below sets 3.
                        Assert.Equal(2, Id("SELECT id_tipo_estado FROM DodoM_estados_parte WHERE id_parte=@p0 AND f_eliminar IS NULL", parte))
                        ' Filtro «Pte. Cerrar» y cierre: las horas pasan al histórico de picajes de Nobita.
                        Buscar(Of TextBox)(ap, "tb_responsable").Text = p.TextoJefe
                        ' Filters by responsible person and shows reports pending close, so the
                        ' approved report appears again to be selected.
                        ClicRaton(Buscar(Of Button)(ap, "bt_pendiente_cerrar"))
                        ClicRaton(Todos(Of Button)(pendientes).Single(Function(b) b.Name = parte.ToString()))
                        Ctl(Of Button)(ap, "bt_cerrar").PerformClick()
                        ' The message gives the report id and the number of employees uploaded: 1,
                        ' only the worker.
                        Assert.True(dlg.Contiene("Se ha completado la subida del parte " & parte & " con 1 empleados."), String.Join(" | ", dlg.Textos))
                        Assert.Equal(3, Id("SELECT id_tipo_estado FROM DodoM_estados_parte WHERE id_parte=@p0 AND f_eliminar IS NULL", parte))
                        ' Closing stores an id on the report that links it to the picking history
                        ' rows checked next.
                        Dim nobita = Id("SELECT id_parte_nobita FROM DodoM_partes_horas WHERE id_parte=@p0", parte)
                        ' The history for that day holds 8 hours of type 1.
                        Assert.Equal("8|1", Txt("SELECT CONCAT(CAST(d.horas AS DECIMAL(10,0)),'|',d.id_tipo_hora) FROM historico_picajes h JOIN desglose_picaje d ON d.id_historico_picaje=h.id_hist_picaje WHERE h.id_parte_hora=@p0 AND DATE(h.f_picaje)='2025-06-12'", nobita))
                        ' Cerrado: ya no se puede eliminar desde los partes.
                        ap.Close()
                        Buscar(Of TextBox)(horas, "tb_parte_trabajo").Text = "(" & parte & ") Parte dia 2025-06-12 00:00:00"
                        Ctl(Of Button)(horas, "bt_eliminar_parte").PerformClick()
                        ' Deleting a closed report is refused with this notice.
                        Assert.True(dlg.Contiene("no puede eliminarlo"))
                    Finally
                        ' Soft-deletes the user's group row so the shared user code is not left in
                        ' this test's group.
                        Bd.Ejecutar("UPDATE DodoM_grupos_empleados SET f_eliminar = NOW() WHERE id_grupo_empleado = @p0", grupo)
                        horas.Close()
                    End Try
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub J96_Excel_de_control_de_presencia()
        EnEspanol(
            Sub()
                Dim p = NuevosPartes()
                ' El asunto con su contrato (proceso de selección) y el operario en el listado de ese proceso.
                Nuevo("DodoM_contrato_cliente", "id_asunto, id_cliente, cod_contrato, id_proceso_seleccion", p.Asunto, 1, "CTR-" & p.Asunto, p.Asunto)
                Nuevo("cptcn_listados", "id_proceso_seleccion, cod_empleado, inicio", p.Asunto, p.Operario, New Date(2025, 6, 1))
                ' Una fila anterior del mismo operario (se fue y volvió): no cuenta para el día 13.
                Nuevo("cptcn_listados", "id_proceso_seleccion, cod_empleado, inicio, fin", p.Asunto, p.Operario, New Date(2025, 5, 1), New Date(2025, 5, 20))
                Using dlg As New Dialogos()
                    Dim horas = AbrirHoras(p)
                    Try
                        ' El selector lleva la hora del momento; el rango acaba ese mismo día.
                        GuardarParte(horas, p, New Date(2025, 6, 13, 10, 30, 0))
                    Finally
                        horas.Close()
                    End Try
                    ' AprobarPartes is opened directly after the hours form is closed, with a date
                    ' range that ends on the report's day.
                    Dim ap As New AprobarPartes With {._asunto = p.Asunto, ._auth_id = Usuario, ._id_cliente = "1"}
                    ap.Show()
                    Try
                        Esperar()
                        Ctl(Of DateTimePicker)(ap, "dtp_inicio").Value = New Date(2025, 6, 1)
                        Ctl(Of DateTimePicker)(ap, "dtp_fin").Value = New Date(2025, 6, 13)
                        ' The file name carries today's date, so an old file is deleted first.
                        Dim ruta = "C:\Solvirel_dodom\Partes_trabajo\control_presencia\control_presencia_DodoM_hr_" & Now.ToString("yyyy-MM-dd") & ".xlsx"
                        If File.Exists(ruta) Then File.Delete(ruta)
                        ClicRaton(Ctl(Of Button)(ap, "bt_presencia"))
                        ' Waits until either the success text or any text containing "error"
                        ' (matched case-insensitively) is recorded, so a failure ends the wait
                        ' early. The assertion then requires success.
                        Esperar(Function() dlg.Contiene("Proceso terminado") OrElse dlg.Contiene("error"))
                        Assert.True(dlg.Contiene("Proceso terminado"), String.Join(" | ", dlg.Textos))
                        Using wb As New NPOI.XSSF.UserModel.XSSFWorkbook(ruta)
                            Dim hoja = wb.GetSheet("Hoja1")
                            Dim cab = hoja.GetRow(0).Cells.Select(Function(c) c.ToString()).ToList()
                            ' Row 0 holds the headers. The worker's row is found by the employee
                            ' code in its first cell, and its columns by header name, including
                            ' the header of the report's date.
                            Dim fila = Enumerable.Range(1, hoja.LastRowNum).Select(Function(i) hoja.GetRow(i)).Single(Function(r) r.GetCell(0).ToString() = p.Operario.ToString())
                            Assert.Contains("OPERARIO " & p.Asunto, fila.GetCell(cab.IndexOf("nombre")).ToString())
                            ' The cell text uses a dot, so it is parsed with the invariant culture
                            ' even though the thread runs es-ES.
                            Assert.Equal(8.0, Double.Parse(fila.GetCell(cab.IndexOf("2025-06-13")).ToString(), Globalization.CultureInfo.InvariantCulture))
                        End Using
                    Finally
                        ap.Close()
                    End Try
                End Using
            End Sub)
    End Sub
#End Region

#Region "J97 Cronograma"
    <Fact>
    Public Sub J97_Cronograma_calcular_excel_comparar_y_eliminar()
        Dim asunto = NuevoAsunto()
        Dim iso = Nuevo("gstpr_wm_isometricos", "id_asunto, cod_isometrico", asunto, "ISO-CR-" & asunto)
        ' Dos spools con una unión sin soldar cada uno, de 6" y de 5/8" (etiquetas del catálogo con la marca de pulgada): 6,625" pendientes.
        For Each sp In {"SP01", "SP02"}
            ' Diameter labels include the inch mark. The decimal values, 6 and 0.625, add up to
            ' the 6.625 inches checked below.
            Dim dia = Nuevo("gstpr_iso_diametros", "diametro_pulgadas, diametro_centesimal", If(sp = "SP01", "6""", "5/8"""), If(sp = "SP01", 6, 0.625))
            Dim t = Nuevo("gstpr_wm_tramos", "id_isometrico, cod_tramo", iso, sp)
            Dim u = Nuevo("gstpr_wm_uniones", "id_isometrico, id_tramo, cod_union", iso, t, "U" & sp)
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, id_isometrico, diametro) VALUES (@p0, @p1, @p2)", u, iso, dia)
        Next
        Using dlg As New Dialogos()
            Dim frm As New Cronograma With {._asunto = asunto, ._auth_id = Usuario, ._id_cliente = "1"}
            frm.Show()
            Esperar()
            Try
                ' Las 14 tablas del dataset van en las dos columnas de su cuadro, sin pasar de ellas.
                Dim tablas = Buscar(Of TableLayoutPanel)(frm, "tlp_tablas_dataset")
                ' Every dataset button sits in column 0 or 1 of the layout, and both columns are
                ' used.
                Assert.Equal({0, 1}, Todos(Of Button)(tablas).Select(Function(b) tablas.GetColumn(b)).Distinct().OrderBy(Function(c) c).ToArray())
                Ctl(Of DateTimePicker)(frm, "dtp_inicio").Value = New Date(2025, 9, 1)
                Ctl(Of DateTimePicker)(frm, "dtp_fin").Value = New Date(2025, 9, 28)
                ' With restrictions off, both spools can be scheduled within the chosen range.
                Ctl(Of CheckBox)(frm, "ck_restricciones").Checked = False
                ' Dos opciones: 100 % y 50 % de los spools por periodo (semanas).
                For Each pct In {100, 50}
                    Ctl(Of NumericUpDown)(frm, "nud_spools").Value = pct
                    Ctl(Of Button)(frm, "bt_calcular").PerformClick()
                Next
                ' Counts exact matches, not substrings, so each calculation must show exactly
                ' "Proceso Concluido".
                Assert.Equal(2, dlg.Textos.LongCount(Function(t) t = "Proceso Concluido"))
                ' Repetir la misma opción se rechaza.
                Ctl(Of Button)(frm, "bt_calcular").PerformClick()
                Assert.True(dlg.Contiene("Esta opcion ya está creada"))
                ' The private dictionary of runs, keyed by option label. Its key order is the
                ' order used below for the comparison column names.
                Dim ejecuciones = DirectCast(Miembro(frm, "ejecuciones"), Dictionary(Of String, DataSet))
                Assert.Equal(2, ejecuciones.Count)
                Dim total = ejecuciones.Values.First().Tables("dt_ejecucion_spools").AsEnumerable().Sum(Function(r) r.Field(Of Decimal)("total_pulg"))
                ' The first run's spool table adds up to 6 + 0.625 = 6.625 pending inches.
                Assert.Equal(6.625D, total)

                ' Se eligen las dos opciones (fila 0) y la tabla de ejecución de spools.
                Dim opciones = Buscar(Of TableLayoutPanel)(frm, "tlp_datos_opciones")
                Dim botonesOpcion = Todos(Of Button)(opciones).Where(Function(b) opciones.GetPositionFromControl(b).Row = 0).ToList()
                ' Tag = 1 marks a button as chosen. Both option buttons in row 0 are marked, and
                ' then only the spool-execution table button in the dataset group.
                botonesOpcion.ForEach(Sub(b) b.Tag = 1)
                Todos(Of Button)(Ctl(Of GroupBox)(frm, "gb_tablas_dataset")).First(Function(b) b.Text.Contains("dt_ejecucion_spools")).Tag = 1
                Ctl(Of Button)(frm, "bt_excel").PerformClick()
                For Each etiqueta In ejecuciones.Keys
                    ' For each run label, the matching file name whose name sorts last is taken.
                    Dim fichero = Directory.GetFiles(Environment.CurrentDirectory).Where(Function(f) Path.GetFileName(f).StartsWith("C:\Solvirel_dodom\Cronograma\") AndAlso f.EndsWith("_" & etiqueta & ".xlsx")).OrderBy(Function(f) f).Last()
                    Using wb As New NPOI.XSSF.UserModel.XSSFWorkbook(fichero)
                        Assert.Equal(1, wb.NumberOfSheets)
                        Assert.Equal("dt_ejecucion_spools", wb.GetSheetAt(0).SheetName)
                        ' LastRowNum is zero-based and row 0 is the header, so it equals the
                        ' number of data rows. Two data rows give LastRowNum 2.
                        Assert.Equal(ejecuciones(etiqueta).Tables("dt_ejecucion_spools").Rows.Count, wb.GetSheetAt(0).LastRowNum)
                    End Using
                    File.Delete(fichero)
                Next

                ' Comparar totales de las dos ejecuciones.
                Ctl(Of Button)(frm, "bt_comparar").PerformClick()
                Dim comp = Application.OpenForms.OfType(Of FormComparadorCronograma)().Single()
                Esperar()
                Ctl(Of Button)(comp, "bt_comparar_totales").PerformClick()
                Dim filasComp = Filas(Ctl(Of DataGridView)(comp, "dtg_comparador"))
                Assert.Equal(2, filasComp.Count)
                ' Each comparison row, found by its run label, shows the same total inches as that
                ' run's spool table.
                Assert.All(filasComp, Sub(r) Assert.Equal(ejecuciones(CStr(r.Cells("Ejecución").Value)).Tables("dt_ejecucion_spools").AsEnumerable().Sum(Function(x) x.Field(Of Decimal)("total_pulg")),
                                                          Convert.ToDecimal(r.Cells("Total Pulgadas").Value)))
                ' Primero una tabla con su filtro de fecha (la rejilla ajusta el ancho de sus columnas) y después
                ' cada botón y otra tabla: la rejilla muestra cada vez lo suyo y la ventana sigue abierta.
                Dim rejilla = Ctl(Of DataGridView)(comp, "dtg_comparador")
                ' The grid's column names joined with "|", used to check what each view shows.
                Dim columnas = Function() String.Join("|", rejilla.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.Name))
                Ctl(Of ComboBox)(comp, "cb_tablas").SelectedItem = "dt_ejecucion_spools"
                ' Choosing a table and the second date filter shows that table's own columns,
                ' starting with cod_unidad.
                Ctl(Of ComboBox)(comp, "cb_fecha").SelectedIndex = 1
                Esperar()
                Assert.StartsWith("cod_unidad|", columnas())
                ' Each step gives a button, the columns it must show and the row count: 2 for the
                ' per-run views, and 4 periods for the schedule, since the range covers 28 days
                ' split into weeks.
                For Each paso In {("bt_comparar_totales", "Ejecución|Total Pulgadas|Total KG Soportes", 2),
                                  ("bt_comparar_fechas", "Ejecución|Fecha Fabricable Mínima|Fecha Fabricable Máxima", 2),
                                  ("bt_comparar_cronograma", "Periodo|" & String.Join("|", ejecuciones.Keys), 4)}
                    Ctl(Of Button)(comp, paso.Item1).PerformClick()
                    Esperar()
                    Assert.Equal(paso.Item2, columnas())
                    Assert.Equal(paso.Item3, Filas(rejilla).Count)
                Next
                Ctl(Of ComboBox)(comp, "cb_tablas").SelectedItem = "dt_isometricos"
                Esperar()
                Assert.Contains("kg (suma)", columnas())
                ' The form must still be open after switching between views.
                Assert.False(comp.IsDisposed)
                comp.Close()
                ' Tabla agrupada por isométrico: dos isométricos de la misma unidad, con un tramo cada uno
                ' (10" y 4 kg; 5" y 2 kg). Cada fila suma sólo los tramos de su isométrico.
                Dim tIsos As New DataTable("dt_isos_j97")
                ' All columns except the two amounts are text. The two rows share unit U1 and
                ' differ only by isometric.
                tIsos.Columns.Add("cod_unidad") : tIsos.Columns.Add("codi_isometrico") : tIsos.Columns.Add("id_tramo")
                tIsos.Columns.Add("total_pulg", GetType(Decimal)) : tIsos.Columns.Add("kg", GetType(Decimal))
                tIsos.Rows.Add("U1", "ISO-A", "1", 10D, 4D)
                tIsos.Rows.Add("U1", "ISO-B", "2", 5D, 2D)
                Dim dsA As New DataSet(), dsB As New DataSet()
                ' Each DataSet gets its own copy because a DataTable can belong to only one
                ' DataSet.
                dsA.Tables.Add(tIsos.Copy()) : dsB.Tables.Add(tIsos.Copy())
                ' The comparer is built straight from label and DataSet pairs, with no schedule
                ' run behind it.
                Dim compIsos As New FormComparadorCronograma(New List(Of KeyValuePair(Of String, DataSet)) From {
                    New KeyValuePair(Of String, DataSet)("A", dsA), New KeyValuePair(Of String, DataSet)("B", dsB)})
                compIsos.Show()
                Esperar()
                Ctl(Of ComboBox)(compIsos, "cb_tablas").SelectedItem = "dt_isos_j97"
                Esperar()
                Dim filaIsoB = Filas(Ctl(Of DataGridView)(compIsos, "dtg_comparador")).Single(Function(r) CStr(r.Cells("codi_isometrico").Value) = "ISO-B")
                ' ISO-B shows only its own 5 inches and 2 kg in run A's columns, not the unit's 15
                ' and 6.
                Assert.Equal(5D, Convert.ToDecimal(filaIsoB.Cells("A | pulgadas (suma)").Value))
                Assert.Equal(2D, Convert.ToDecimal(filaIsoB.Cells("A | kg (suma)").Value))
                compIsos.Close()

                ' Eliminar las opciones elegidas.
                Ctl(Of Button)(frm, "bt_eliminar").PerformClick()
                ' Both options were chosen, so deleting them empties the shared dictionary.
                Assert.Empty(ejecuciones)
            Finally
                frm.Close()
            End Try
        End Using
    End Sub
#End Region

#Region "Reglas"
    ''' <summary>
    ''' Control de materiales: acciones sin selección avisan sin escribir; los filtros de suministro y
    ''' de texto acotan las líneas; sin cantidades servidas la línea está pendiente.
    ''' </summary>
    <Fact>
    Public Sub Reglas_control_materiales_sin_seleccion_y_filtros()
        Dim m = NuevosMateriales()
        Using dlg As New Dialogos()
            Dim frm = AbrirControlMateriales(m)
            Try
                Dim lineas = DirectCast(Miembro(frm, "dgvLineas"), DataGridView)
                ' With no selection, each action must show its notice without writing anything, as
                ' the two counts below check.
                lineas.ClearSelection()
                Pulsar(DirectCast(Miembro(frm, "btCerrar"), Button))
                Assert.True(dlg.Contiene("Selecciona en la rejilla las líneas que quieres dar por suministradas."))
                Pulsar(DirectCast(Miembro(frm, "btReabrir"), Button))
                Assert.True(dlg.Contiene("Selecciona en la rejilla las líneas que quieres reabrir."))
                DirectCast(Miembro(frm, "dgvExcepciones"), DataGridView).ClearSelection()
                Pulsar(DirectCast(Miembro(frm, "btAsignar"), Button))
                Assert.True(dlg.Contiene("Solo se pueden asignar las que traen tag del cliente."))
                Assert.Equal(0, Id("SELECT COUNT(*) FROM DodoM_cm_cierre WHERE id_asunto=@p0", m.Asunto))
                Assert.Equal(0, Id("SELECT COUNT(*) FROM DodoM_cm_asignacion WHERE id_asunto=@p0", m.Asunto))

                ' Filtro de suministro: sin «parcial» la línea (4 de 10) no sale.
                Dim clb = DirectCast(Miembro(frm, "clbEstado"), CheckedListBox)
                ' Unticks the first state whose text starts with "parcial". The test's only line
                ' (4 of 10 served) is partial, so the grid becomes empty.
                clb.SetItemChecked(Enumerable.Range(0, clb.Items.Count).First(Function(i) clb.Items(i).ToString().StartsWith("parcial")), False)
                ' Invocar does not await what the method returns. EsperarMateriales polls the
                ' loading flag instead.
                Invocar(frm, "ConsultarAsync")
                EsperarMateriales(frm)
                Assert.Empty(Filas(lineas))
                ' Every state is ticked again so the text search below is the only filter.
                For i = 0 To clb.Items.Count - 1
                    clb.SetItemChecked(i, True)
                Next
                ' Búsqueda por texto: un código que no está no deja líneas; el del isométrico, la suya.
                DirectCast(Miembro(frm, "txtBuscar"), TextBox).Text = "NO-EXISTE-" & m.Asunto
                Invocar(frm, "ConsultarAsync")
                EsperarMateriales(frm)
                Assert.Empty(Filas(lineas))
                DirectCast(Miembro(frm, "txtBuscar"), TextBox).Text = m.CodIso
                Invocar(frm, "ConsultarAsync")
                EsperarMateriales(frm)
                Assert.Single(Filas(lineas))
            Finally
                frm.Close()
            End Try
        End Using
        ' Sin nada servido en la importación, la necesidad consolidada queda pendiente.
        Bd.Ejecutar("UPDATE DodoM_cm_import_linea SET cant_servida = NULL WHERE id_import = @p0", m.Import)
        ControlMaterialesConsultas.Reconsolidar(m.Asunto)
        ' The query class is called directly, filtered only by subject, and its first row must
        ' read "pendiente".
        Dim f As New ControlMaterialesConsultas.FiltroMateriales With {.IdAsunto = m.Asunto}
        Assert.Equal("pendiente", ControlMaterialesConsultas.ConsultarLineas(f).Rows(0)("estado"))
    End Sub

    ''' <summary>
    ''' Proyecto: modificar horas sin líneas elegidas, aprobar sin parte elegido y comparar con una
    ''' sola ejecución se rechazan sin escribir.
    ''' </summary>
    <Fact>
    Public Sub Reglas_proyecto_sin_seleccion()
        Dim asunto = NuevoAsunto()
        Using dlg As New Dialogos()
            ' Modificar horas sin líneas elegidas en el resumen del parte.
            Dim horas As New HorasEmpleados With {._asunto = asunto, ._auth_id = Usuario, ._id_cliente = "1", .orden_trabajo = "#"}
            horas.Show()
            Esperar()
            Try
                Ctl(Of Button)(horas, "bt_modificar_horas").PerformClick()
                Assert.True(dlg.Contiene("No se han seleccionado registros para modificar"))
            Finally
                horas.Close()
            End Try

            Dim ap As New AprobarPartes With {._asunto = asunto, ._auth_id = Usuario, ._id_cliente = "1"}
            ap.Show()
            Esperar()
            Try
                Ctl(Of Button)(ap, "bt_aprobar").PerformClick()
                ' With no report chosen, approving shows the refusal.
                Assert.True(dlg.Contiene("El parte no se ha aprobado."))
            Finally
                ap.Close()
            End Try

            Dim cr As New Cronograma With {._asunto = asunto, ._auth_id = Usuario, ._id_cliente = "1"}
            cr.Show()
            Esperar()
            Try
                Ctl(Of Button)(cr, "bt_comparar").PerformClick()
                Assert.True(dlg.Contiene("Selecciona al menos dos ejecuciones para comparar."))
                ' With fewer than two runs the comparer window must not open at all.
                Assert.Empty(Application.OpenForms.OfType(Of FormComparadorCronograma)())
            Finally
                cr.Close()
            End Try
        End Using
    End Sub
#End Region

End Class
