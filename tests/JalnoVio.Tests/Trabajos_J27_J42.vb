Imports System.Reflection

''' <summary>
''' Trabajos J27–J42: marcaje END, alcance END, configuración de uniones y reglas de % END,
''' a través de los formularios y módulos que llaman sus botones.
''' </summary>
Public Class Trabajos_J27_J42
    ''' <summary>El programa usa como _auth_id el código de empleado (numérico) del usuario.</summary>
    Private Const Usuario As String = "919001"

    ''' <summary>Llama un método (también privado) como lo hace su botón.</summary>
    Private Shared Function Llamar(obj As Object, metodo As String, ParamArray args() As Object) As Object
        If args Is Nothing Then args = New Object() {Nothing}
        Dim t = If(TypeOf obj Is Type, CType(obj, Type), obj.GetType())
        Dim mi = t.GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).
            First(Function(m) m.Name = metodo AndAlso m.GetParameters().Length = args.Length)
        Try
            Return mi.Invoke(If(TypeOf obj Is Type, Nothing, obj), args)
        Catch ex As TargetInvocationException
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Throw
        End Try
    End Function

    ''' <summary>Campo o propiedad (también privados).</summary>
    Private Shared Function Valor(obj As Object, nombre As String) As Object
        Const F = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        Dim t = obj.GetType()
        Do While t IsNot Nothing
            Dim fi = t.GetField(nombre, F)
            If fi IsNot Nothing Then Return fi.GetValue(obj)
            Dim pi = t.GetProperty(nombre, F)
            If pi IsNot Nothing Then Return pi.GetValue(obj)
            t = t.BaseType
        Loop
        Throw New MissingMemberException(nombre)
    End Function

    ''' <summary>Bombea mensajes hasta que se cumple la condición (o vence el plazo).</summary>
    Private Shared Function Esperar(cond As Func(Of Boolean), Optional ms As Integer = 20000) As Boolean
        Dim sw = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If cond() Then Return True
            Threading.Thread.Sleep(20)
        Loop While sw.ElapsedMilliseconds < ms
        Return False
    End Function

    ''' <summary>
    ''' Cierra los avisos modales (MessageBox y diálogos del programa) que abra el trabajo y guarda
    ''' su texto; un botón de respuesta por defecto (Sí/Aceptar) según <see cref="Respuesta"/>.
    ''' </summary>
    Private NotInheritable Class Avisos
        Implements IDisposable
        Public ReadOnly Textos As New List(Of String)
        Public Respuesta As DialogResult = DialogResult.OK
        ''' <summary>Diálogos que la prueba rellena y acepta ella misma (por el comienzo del título).</summary>
        Public ReadOnly Acciones As New Dictionary(Of String, Action(Of Form))
        Private ReadOnly _t As New Timer With {.Interval = 150}
        Private ReadOnly _propios As HashSet(Of Form)
        Public Sub New()
            _propios = New HashSet(Of Form)(Application.OpenForms.Cast(Of Form)())
            AddHandler _t.Tick, AddressOf Revisar
            _t.Start()
        End Sub
        Public Sub Conservar(f As Form)
            _propios.Add(f)
        End Sub
        Private Sub Revisar(sender As Object, e As EventArgs)
            For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                If _propios.Contains(f) OrElse Not f.Modal OrElse Not f.Visible Then Continue For
                Dim texto = f.Text
                Dim fi = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                If fi IsNot Nothing Then texto &= ": " & CStr(fi.GetValue(f))
                Textos.Add(texto)
                Dim clave = Acciones.Keys.FirstOrDefault(Function(k) f.Text.StartsWith(k, StringComparison.Ordinal))
                If clave IsNot Nothing Then
                    Dim accion = Acciones(clave)
                    _propios.Add(f)
                    accion(f)
                    Continue For
                End If
                f.DialogResult = Respuesta
                f.Close()
            Next
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            _t.Stop()
            _t.Dispose()
        End Sub
    End Class

    ''' <summary>Obra de prueba: isométrico, spool y uniones soldadas con sus características y la regla de % END.</summary>
    Private Class Obra
        Public IdAsunto As Integer
        Public Codigo As String
        Public IdIso As Integer
        Public IdTramo As Integer
        Public IdTipoUnion As Integer
        Public IdEsp As Integer
        Public IdUbic As Integer
        Public IdDiam As Integer
        Public IdMat As Integer
        Public CodSoldador As Integer
        Public IdWps As Integer
        Public Uniones As New List(Of Integer)
    End Class

    Private Shared Function Id(sql As String, ParamArray p() As Object) As Integer
        Return CInt(Bd.Escalar(sql, p))
    End Function

    ''' <summary>
    ''' Asunto <paramref name="idAsunto"/> limpio con <paramref name="n"/> uniones BW soldadas por un
    ''' mismo soldador y WPS (con su estado inicial y en el Welding Book), y las reglas generales de
    ''' <paramref name="pctRx"/> % de Rx (id_end 3) y 100 % de Visual (id_end 1).
    ''' </summary>
    Private Shared Function PrepararObra(idAsunto As Integer, n As Integer, Optional pctRx As Decimal = 10D) As Obra
        Dim o As New Obra With {.IdAsunto = idAsunto, .Codigo = "J" & idAsunto.ToString()}
        Bd.Ejecutar("DELETE FROM asuntos WHERE id_asunto = @p0", idAsunto)
        Bd.Ejecutar("INSERT INTO asuntos (id_asunto, asunto) VALUES (@p0, @p1)", idAsunto, o.Codigo)
        For Each t In {"ri FROM gstpr_wm_end_requeridos_r_i ri JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = ri.id_end_requerido JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union",
                       "rq FROM gstpr_wm_end_requeridos rq JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union",
                       "p FROM gstpr_wm_datos_produccion_union p JOIN gstpr_wm_uniones u ON u.id_union = p.id_union",
                       "g FROM gstpr_wm_datos_caracteristicas_union_generales g JOIN gstpr_wm_uniones u ON u.id_union = g.id_union",
                       "u FROM gstpr_wm_uniones u",
                       "x FROM gstpr_wm_tramos x",
                       "i FROM gstpr_wm_isometricos i"}
            Bd.Ejecutar("DELETE " & t & If(t.StartsWith("i "), "", If(t.StartsWith("x "), " JOIN gstpr_wm_isometricos i ON i.id_isometrico = x.id_isometrico", " JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico")) & " WHERE i.id_asunto = @p0", idAsunto)
        Next
        For Each t In {"dodom_especificacion_porcentaje_end", "gstpr_wm_end_remesas", "gstpr_wm_end_informes", "DodoM_porcentaje_end_batch",
                       "DodoM_asunto_porcentaje_end_config", "DodoM_porcentaje_end_alcance", "DodoM_asunto_pe_zona_tecnico",
                       "DodoM_end_nota_operativa", "DodoM_tarea_pendiente", "DodoM_pe_accion_marcaje"}
            Bd.Ejecutar("DELETE FROM " & t & " WHERE id_asunto = @p0", idAsunto)
        Next
        o.IdTipoUnion = Id("INSERT INTO gstpr_iso_tipo_union (tipo_union, cuenta_soldadas, cuenta_soportes) VALUES (@p0, '1', '0') RETURNING id_tipo_union", "BW" & idAsunto)
        o.IdEsp = Id("INSERT INTO gstpr_wm_uniones_especificacion (cod_especificacion, is_tratamiento_termico) VALUES (@p0, 0) RETURNING id_especificacion", "A1A-" & idAsunto)
        o.IdUbic = Id("INSERT INTO gstpr_wm_ubicacion (cod_ubicacion, tipo_ubicacion) VALUES ('F', '1') RETURNING id_ubicacion")
        o.IdDiam = Id("INSERT INTO gstpr_iso_diametros (diametro_pulgadas, diametro_centesimal) VALUES ('2', 2) RETURNING id_diametro")
        o.IdMat = Id("INSERT INTO gstpr_iso_material (material) VALUES (@p0) RETURNING id_material", "CS-" & idAsunto)
        o.CodSoldador = idAsunto
        Bd.Ejecutar("DELETE FROM empleados WHERE cod_empleado = @p0", idAsunto)
        Bd.Ejecutar("INSERT INTO empleados (cod_empleado, nombre, apellidos, cod_soldador) VALUES (@p0, 'Soldador', @p1, @p2)", idAsunto, o.Codigo, "S" & idAsunto)
        o.IdWps = Id("INSERT INTO gstpr_calidad_wps (procedimiento) VALUES (@p0) RETURNING id_wps", "WPS-" & idAsunto)
        o.IdIso = Id("INSERT INTO gstpr_wm_isometricos (id_asunto, cod_isometrico, is_welding_book, f_crear) VALUES (@p0, @p1, '1', NOW()) RETURNING id_isometrico", idAsunto, o.Codigo & "-ISO-1")
        o.IdTramo = Id("INSERT INTO gstpr_wm_tramos (id_isometrico, cod_tramo, f_crear) VALUES (@p0, 'SP01', NOW()) RETURNING id_tramo", o.IdIso)
        For k = 1 To n
            Dim idU = Id("INSERT INTO gstpr_wm_uniones (id_isometrico, id_tramo, cod_union, is_welding_book, f_crear) VALUES (@p0, @p1, @p2, '1', NOW()) RETURNING id_union", o.IdIso, o.IdTramo, "W" & k)
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_estados_union (id_union, id_estado_activo, id_estado_ensayo, id_estado_fabricacion, f_crear) VALUES (@p0, 1, 1, 1, NOW())", idU)
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, id_isometrico, cod_union, tipo_union, cod_especificacion, diametro, material, zona_trabajo, f_crear) " &
                        "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, NOW())", idU, o.IdIso, "W" & k, o.IdTipoUnion, o.IdEsp, o.IdDiam, o.IdMat, o.IdUbic)
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_produccion_union (id_union, soldador1, wps, fecha_soldado, f_crear) VALUES (@p0, @p1, @p2, @p3, NOW())",
                        idU, o.CodSoldador, o.IdWps, New Date(2025, 3, 1).AddDays(k))
            o.Uniones.Add(idU)
        Next
        Bd.Ejecutar("INSERT INTO dodom_especificacion_porcentaje_end (id_asunto, id_end, porcentaje, f_crear) VALUES (@p0, 3, @p1, NOW()), (@p0, 1, 100, NOW())", idAsunto, pctRx)
        Return o
    End Function

    Private Shared Function Controles(Of T As Control)(raiz As Control) As List(Of T)
        Dim res As New List(Of T)
        For Each c As Control In raiz.Controls
            If TypeOf c Is T Then res.Add(CType(c, T))
            res.AddRange(Controles(Of T)(c))
        Next
        Return res
    End Function

    Private Shared Sub Pulsar(raiz As Control, texto As String)
        Controles(Of Button)(raiz).First(Function(b) b.Text = texto).PerformClick()
    End Sub

    ''' <summary>El InputBox de Microsoft.VisualBasic: escribe el texto y pulsa OK; un aviso Sí/No con
    ''' el mismo título se acepta.</summary>
    Private Shared Sub ResponderInputBox(f As Form, texto As String)
        Dim cajas = Controles(Of TextBox)(f)
        If cajas.Count = 0 Then
            f.DialogResult = DialogResult.Yes
            f.Close()
            Return
        End If
        cajas.Single().Text = texto
        Pulsar(f, "OK")
    End Sub

    ''' <summary>El diálogo Guardar como de WinForms (Mono): escribe la ruta y pulsa Save.</summary>
    Private Shared Sub GuardarComo(f As Form, ruta As String)
        Controles(Of ComboBox)(f).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle <> ComboBoxStyle.DropDownList).Text = ruta
        Pulsar(f, "Save")
    End Sub

    ''' <summary>Texto de todas las celdas de un .xlsx.</summary>
    Private Shared Function TextoXlsx(ruta As String) As String
        Dim sb As New Text.StringBuilder()
        Using fs = IO.File.OpenRead(ruta)
            Dim wb As New NPOI.XSSF.UserModel.XSSFWorkbook(fs)
            For h = 0 To wb.NumberOfSheets - 1
                For Each fila As NPOI.SS.UserModel.IRow In wb.GetSheetAt(h)
                    For Each c In fila.Cells
                        sb.Append(c.ToString()).Append("|"c)
                    Next
                Next
            Next
        End Using
        Return sb.ToString()
    End Function

    ''' <summary>PDF de una página con el texto dado (fuente estándar Helvetica).</summary>
    Private Shared Sub EscribirPdf(ruta As String, texto As String)
        Using fs = IO.File.Create(ruta)
            Dim doc As New iTextSharp.text.Document()
            iTextSharp.text.pdf.PdfWriter.GetInstance(doc, fs)
            doc.Open()
            doc.Add(New iTextSharp.text.Paragraph(texto))
            doc.Close()
        End Using
    End Sub

    Private Shared Function Esperado(Of T)(tarea As Task(Of T)) As T
        Esperar(Function() tarea.IsCompleted, 30000)
        Return tarea.Result
    End Function

    Private Shared Function Escalar(sql As String, ParamArray p() As Object) As String
        Return Convert.ToString(Bd.Escalar(sql, p), Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function EnLista(ids As IEnumerable(Of Integer)) As String
        Return String.Join(",", ids)
    End Function

    ''' <summary>Marcaje END del asunto abierto como lo abre el raíl, con el detalle cargado («Cargar detalle»).</summary>
    Private Shared Function AbrirMarcaje(o As Obra, av As Avisos, Optional permisos As ArrayList = Nothing) As PorcentajeEnd_Marcaje
        Dim frm As New PorcentajeEnd_Marcaje With {.Name = "PorcentajeEnd_Marcaje", ._asunto = o.IdAsunto, ._auth_id = Usuario, ._id_cliente = 1,
                                                   ._permisos = If(permisos, New ArrayList())}
        av.Conservar(frm)
        frm.Show()
        Esperar(Function() Not CBool(Valor(frm, "_cargando")) AndAlso CType(Valor(frm, "cboEndPct100"), ComboBox).Items.Count > 1)
        Llamar(frm, "OnCargarDetalle", Nothing, EventArgs.Empty)
        Esperar(Function() GridDetalle(frm).Rows.Count >= o.Uniones.Count)
        Esperar(Function() Not CBool(Valor(frm, "_cargando")))
        Return frm
    End Function

    Private Shared Function GridDetalle(frm As Form) As DataGridView
        Return CType(Valor(frm, "dgvDetalle"), DataGridView)
    End Function

    Private Shared Sub Seleccionar(dgv As DataGridView, ParamArray filas() As Integer)
        dgv.ClearSelection()
        For Each i In filas
            dgv.Rows(i).Selected = True
        Next
    End Sub

    ''' <summary>Fila del detalle de una unión (el orden del grid no es el de alta).</summary>
    Private Shared Function FilaDe(dgv As DataGridView, idUnion As Integer) As Integer
        Return dgv.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id_union").Value) = idUnion).Index
    End Function

    ''' <summary>Pulsa un botón del marcaje (handler async) y espera a que sus avisos y su recarga terminen.</summary>
    Private Shared Sub PulsarMarcaje(frm As Form, av As Avisos, handler As String, avisosEsperados As Integer)
        Dim antes = av.Textos.Count
        Llamar(frm, handler, Nothing, EventArgs.Empty)
        Esperar(Function() av.Textos.Count >= antes + avisosEsperados, 15000)
        Esperar(Function() Not CBool(Valor(frm, "_cargando")), 15000)
        Esperar(Function() False, 500)
    End Sub

    ''' <summary>Laboratorio, ventana e inspector de prueba; remesa creada con las llamadas del botón
    ''' Aceptar del diálogo «Remesa END» (modo «Crear remesa nueva»).</summary>
    Private Shared Function CrearRemesa(fn As Funciones, o As Obra, idEnd As Integer, Optional fecha As Date? = Nothing) As Integer
        Dim idLab = Id("INSERT INTO gstpr_calidad_laboratorios (laboratorio, abreviatura) VALUES (@p0, 'LB') RETURNING id_laboratorio", "LAB-" & o.IdAsunto)
        Dim idVen = Id("INSERT INTO gstpr_wm_end_ventanas (ventana_end) VALUES ('V1') RETURNING id_ventana_end")
        Dim insp = PorcentajeEndRemesaInspectores.AltaInspectorLaboratorio(idLab, "Inspector " & o.IdAsunto, Usuario)
        Assert.Equal("", insp.MensajeError)
        Dim crea = PorcentajeEndMarcajeAcciones.CrearRemesaEnd(fn, "", idLab, "LAB-" & o.IdAsunto, If(fecha, New Date(2025, 4, 1)), idVen, "V1", "Tec", idEnd, "",
                                                               o.CodSoldador, "", False, {insp.IdInspector})
        Assert.Equal("", crea.mensajeError)
        Return crea.idRemesa
    End Function

    Private Const SqlRequeridos As String = "SELECT GROUP_CONCAT(CONCAT_WS(':', rq.id_union, rq.id_end, IF(rq.v_b_ok IS NULL, '-', 'ok'), IF(rq.n_a IS NULL, '-', 'na')) ORDER BY rq.id_union, rq.id_end) " &
                                            "FROM gstpr_wm_end_requeridos rq JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
                                            "WHERE rq.f_eliminar IS NULL AND i.id_asunto = @p0"

    ' ============================ 3a. Marcaje END ============================

    <Fact>
    Public Sub J27_Revisar_requisito_END_del_alcance()
        Dim o = PrepararObra(919270, 4)
        Using av As New Avisos()
            Dim frm = AbrirMarcaje(o, av)
            ' Una recarga completa que adelanta a la del detalle no deja a la vista su aviso «cargando».
            Dim cargas = {CType(Llamar(frm, "RecargarDetalleAsync"), Task), CType(Llamar(frm, "RecargarTodoAsync"), Task)}
            Esperar(Function() cargas.All(Function(c) c.IsCompleted) AndAlso Not CBool(Valor(frm, "_cargando")), 15000)
            Assert.False(CType(Valor(frm, "lblCargaDetalle"), Label).Visible)
            Dim dgv = GridDetalle(frm)
            ' Una fila por unión soldada con el % de cada END que le aplica por regla.
            Assert.Equal(4, dgv.Rows.Count)
            For Each r As DataGridViewRow In dgv.Rows
                Assert.Equal(10D, CDec(r.Cells("Rx_pct").Value))
                Assert.Equal(100D, CDec(r.Cells("Visual_pct").Value))
                Assert.Equal("S" & o.IdAsunto, CStr(r.Cells("cod_soldado").Value))
            Next
            ' Resumen por END del detalle: 10 % de 4 uniones pide 1 Rx; el 100 % pide las 4 Visual.
            Dim ambito = PorcentajeEndMarcajeResumen.ConstruirAmbitoPorEndDesdePivotDetalle(CType(CType(dgv.DataSource, BindingSource).DataSource, DataTable), o.IdAsunto)
            Dim req = ambito.AsEnumerable().ToDictionary(Function(r) CStr(r("cod_end")), Function(r) CInt(r("end_requeridos")))
            Assert.Equal(1, req("Rx"))
            Assert.Equal(4, req("Visual"))
            ' Recalcular y Deshacer (sin acción previa: lo avisa).
            Llamar(frm, "OnRecalcular", Nothing, EventArgs.Empty)
            Esperar(Function() CType(Valor(frm, "btRecalcular"), Button).Enabled AndAlso Not CBool(Valor(frm, "_cargando")), 15000)
            Assert.Equal(4, GridDetalle(frm).Rows.Count)
            PulsarMarcaje(frm, av, "OnDeshacer", 1)
            Assert.DoesNotContain(av.Textos, Function(t) t.Contains("Error"))
            Assert.Contains(av.Textos, Function(t) t.Contains("No hay ninguna acción que deshacer."))
            ' Batch B61 y después «Ver uniones» de una remesa: la remesa sustituye al batch y W1 muestra su batch B60.
            Dim fn = CType(Valor(frm, "_funciones"), Funciones)
            Dim idB60 = Id("INSERT INTO DodoM_porcentaje_end_batch (batch_no_ep, id_soldador, id_wps, porcentaje, id_end, id_asunto, f_crear) VALUES ('B60', @p0, @p1, 10, 3, @p2, NOW()) RETURNING id_batch", o.CodSoldador, o.IdWps, o.IdAsunto)
            Dim idB61 = Id("INSERT INTO DodoM_porcentaje_end_batch (batch_no_ep, id_soldador, id_wps, porcentaje, id_end, id_asunto, f_crear) VALUES ('B61', @p0, @p1, 10, 3, @p2, NOW()) RETURNING id_batch", o.CodSoldador, o.IdWps, o.IdAsunto)
            Bd.Ejecutar("INSERT INTO DodoM_porcentaje_end_batch_union (id_union, id_batch, posicion_en_batch) VALUES (@p0, @p1, 1), (@p2, @p3, 1)", o.Uniones(0), idB60, o.Uniones(1), idB61)
            Dim idRemesa = CrearRemesa(fn, o, 3)
            Esperado(PorcentajeEndMarcajeAcciones.AnadirUnionesSeleccionRemesaAsync(fn, Usuario, {(o.Uniones(0), 3, "sin_marcar"), (o.Uniones(1), 3, "sin_marcar")}, idRemesa, 0))
            Llamar(frm, "CargarComboBatch")
            Llamar(frm, "RefrescarComboRemesaMarcaje", idRemesa)
            CType(Valor(frm, "selBatch"), SelectorLista).SeleccionarPorId(idB61)
            Esperar(Function() False, 500)
            Esperar(Function() Not CBool(Valor(frm, "_cargando")), 15000)
            PulsarMarcaje(frm, av, "OnFiltrarDetalleRemesa", 0)
            Assert.Equal("B60", Convert.ToString(GridDetalle(frm).Rows(FilaDe(GridDetalle(frm), o.Uniones(0))).Cells("Rx_batch").Value))
            ' También en el pivot, que vuelve a las 4 uniones del asunto, y en la etiqueta END, que deja el RX del batch.
            Dim totalPivot = Function() CInt(CType(Valor(frm, "dgvAmbito"), DataGridView).Rows(0).Cells("total_uniones").Value)
            Esperar(Function() totalPivot() = 4, 5000)
            Assert.Equal(4, totalPivot())
            Assert.Equal("-", CType(Valor(frm, "lblEndSeleccionado"), Label).Text)
            ' «Recalcular» carga el resumen de batches, que está en la ventana: 2 batches de Rx.
            Llamar(frm, "OnRecalcular", Nothing, EventArgs.Empty)
            Esperar(Function() CType(Valor(frm, "btRecalcular"), Button).Enabled AndAlso Not CBool(Valor(frm, "_cargando")), 15000)
            Dim rb = CType(Valor(frm, "dgvResumenBatchAmbito"), DataGridView)
            Assert.Same(frm, rb.FindForm())
            Assert.True(rb.Visible)
            Assert.Equal(2, CInt(rb.Rows(0).Cells("Rx").Value))
            ' Con la remesa activa, el batch B60 la sustituye: el detalle lista solo W1.
            CType(Valor(frm, "selBatch"), SelectorLista).SeleccionarPorId(idB60)
            Esperar(Function() False, 500)
            Esperar(Function() Not CBool(Valor(frm, "_cargando")), 15000)
            Assert.Equal(o.Uniones(0), CInt(Assert.Single(GridDetalle(frm).Rows.Cast(Of DataGridViewRow)()).Cells("id_union").Value))
            ' Rx realizado del ámbito: W1 liberada en B60 y, además, en un batch de Visual, cuenta una vez (su batch).
            Bd.Ejecutar("UPDATE gstpr_wm_end_requeridos SET liberado = '1' WHERE f_eliminar IS NULL AND id_end = 3 AND id_union = @p0", o.Uniones(0))
            Dim idBVis = Id("INSERT INTO DodoM_porcentaje_end_batch (batch_no_ep, id_soldador, id_wps, porcentaje, id_end, id_asunto, f_crear) VALUES ('B62', @p0, @p1, 10, 1, @p2, NOW()) RETURNING id_batch", o.CodSoldador, o.IdWps, o.IdAsunto)
            Bd.Ejecutar("INSERT INTO DodoM_porcentaje_end_batch_union (id_union, id_batch, posicion_en_batch) VALUES (@p0, @p1, 1)", o.Uniones(0), idBVis)
            Dim porIso = PorcentajeEndLiberacionConsultas.CargarResumenAmbito(o.IdAsunto, fm:=New PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd With {.IdAsunto = o.IdAsunto, .VerIsometricos = True})
            Assert.Equal(1, CInt(Assert.Single(porIso.AsEnumerable())("Rx_ok")))
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J28_Marcar_ensayos_END()
        Dim o = PrepararObra(919280, 5)
        Using av As New Avisos()
            Dim frm = AbrirMarcaje(o, av)
            Dim dgv = GridDetalle(frm)
            Seleccionar(dgv, FilaDe(dgv, o.Uniones(0)))
            PulsarMarcaje(frm, av, "OnUnionMarcada", 1)
            CType(Valor(frm, "cboEndPct100"), ComboBox).SelectedItem = "Visual"
            Seleccionar(dgv, FilaDe(dgv, o.Uniones(1)))
            PulsarMarcaje(frm, av, "OnOkSinInforme", 1)
            Seleccionar(dgv, FilaDe(dgv, o.Uniones(2)))
            PulsarMarcaje(frm, av, "OnNaSinInforme", 1)
            Assert.Contains("1 unión(es) marcada(s) en campo.", av.Textos(0))
            Assert.Contains("1 OK verbal registrado(s).", av.Textos(1))
            Assert.Contains("1 N/A sin informe registrado(s).", av.Textos(2))
            Assert.Equal("1", Escalar("SELECT COUNT(*) FROM DodoM_marcado_union_en_campo WHERE f_eliminar IS NULL AND id_union = @p0", o.Uniones(0)))
            ' Visual al 100 % en el ámbito: marca las 3 que faltan (confirmando el aviso).
            av.Respuesta = DialogResult.Yes
            ' Con Visual elegido en el combo, el botón «Marcar todas 100%» se puede pulsar.
            Dim antes = av.Textos.Count
            CType(Valor(frm, "btMarcarTodasPct100"), Button).PerformClick()
            Esperar(Function() av.Textos.Count >= antes + 2, 15000)
            Esperar(Function() Not CBool(Valor(frm, "_cargando")), 15000)
            Esperar(Function() False, 500)
            Assert.Contains(av.Textos, Function(t) t.Contains("3 marcada(s)"))
            Dim u = o.Uniones
            Assert.Equal($"{u(0)}:1:-:-,{u(1)}:1:ok:-,{u(2)}:1:-:na,{u(3)}:1:-:-,{u(4)}:1:-:-", Escalar(SqlRequeridos, o.IdAsunto))
            ' Forzar PAUT en la técnica Rx/PAUT de una unión.
            Seleccionar(dgv, FilaDe(dgv, u(3)))
            Llamar(frm, "OnUtRxOverrideUt", Nothing, EventArgs.Empty)
            Esperar(Function() Escalar("SELECT end_ut_rx FROM DodoM_porcentaje_end_ut_rx_override WHERE f_eliminar IS NULL AND id_union = @p0", u(3)) <> "", 10000)
            Assert.Equal("PAUT", Escalar("SELECT end_ut_rx FROM DodoM_porcentaje_end_ut_rx_override WHERE f_eliminar IS NULL AND id_union = @p0", u(3)))
            ' Las acciones quedan en la actividad del marcaje.
            Assert.Equal("ok_sin_informe", Escalar("SELECT tipo_accion FROM DodoM_pe_accion_marcaje WHERE id_asunto = @p0 AND id_union = @p1", o.IdAsunto, u(1)))
            ' «Corregir producción»: el diálogo propone el soldador y el WPS de producción; se elige otro WPS y se acepta.
            Dim idWps2 = Id("INSERT INTO gstpr_calidad_wps (procedimiento) VALUES (@p0) RETURNING id_wps", "WPS2-" & o.IdAsunto)
            Dim propuesto = ""
            av.Acciones("Corregir producción") = Sub(d)
                                                     Dim cbos = Controles(Of ComboBox)(d)
                                                     propuesto = String.Join("|", cbos.Select(Function(c) CType(c.SelectedItem, KeyValuePair(Of Integer, String)).Key))
                                                     cbos(1).SelectedItem = cbos(1).Items.Cast(Of KeyValuePair(Of Integer, String))().First(Function(kv) kv.Key = idWps2)
                                                     Pulsar(d, "Aceptar")
                                                 End Sub
            Seleccionar(dgv, FilaDe(dgv, u(4)))
            PulsarMarcaje(frm, av, "OnCorregirProduccionClick", 2)
            Assert.Equal(o.CodSoldador & "|" & o.IdWps, propuesto)
            Assert.Contains(av.Textos, Function(t) t.Contains("Producción actualizada: " & o.Codigo & "-ISO-1 / W5"))
            Assert.Equal(o.CodSoldador & "|" & idWps2, Escalar("SELECT CONCAT(soldador1, '|', wps) FROM gstpr_wm_datos_produccion_union WHERE f_eliminar IS NULL AND id_union = @p0", u(4)))
            ' Resumen del detalle: la OK sin informe ya cuenta en Informe/liberadas (con la N/A) y resta de Pendientes una sola vez.
            Llamar(frm, "OnCargarDetalle", Nothing, EventArgs.Empty)
            Esperar(Function() False, 500)
            Esperar(Function() Not CBool(Valor(frm, "_cargando")), 15000)
            Dim resumen = PorcentajeEndMarcajeResumen.ConstruirResumenDesdeDetallePivot(CType(CType(GridDetalle(frm).DataSource, BindingSource).DataSource, DataTable),
                PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(o.IdAsunto), PorcentajeEndLiberacionConsultas.CargarPorcentajesEndPorCodEndAsunto(o.IdAsunto))
            Dim visual = Function(m As String) CInt(resumen.AsEnumerable().Single(Function(r) CStr(r("metrica_cod")) = m)(PorcentajeEndMarcajeResumen.ColResumenEndPct("Visual", 100D)))
            Assert.Equal(2, visual("informe_liberadas"))
            Assert.Equal(visual("req") - 2, visual("pendientes"))
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J29_Gestionar_remesas()
        Dim o = PrepararObra(919290, 3)
        Using av As New Avisos()
            Dim frm = AbrirMarcaje(o, av)
            Dim dgv = GridDetalle(frm)
            CType(Valor(frm, "cboEndPct100"), ComboBox).SelectedItem = "Visual"
            Dim idRemesa = CrearRemesa(CType(Valor(frm, "_funciones"), Funciones), o, 1)
            Llamar(frm, "RefrescarComboRemesaMarcaje", idRemesa)
            Seleccionar(dgv, FilaDe(dgv, o.Uniones(0)), FilaDe(dgv, o.Uniones(1)))
            av.Respuesta = DialogResult.Yes
            PulsarMarcaje(frm, av, "OnAnadirSeleccionRemesa", 2)
            Assert.Contains(av.Textos, Function(t) t.Contains("2 procesada(s)"))
            Const SqlRi = "SELECT GROUP_CONCAT(rq.id_union ORDER BY rq.id_union) FROM gstpr_wm_end_requeridos rq JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL " &
                          "WHERE rq.f_eliminar IS NULL AND ri.id_end_remesa = @p0 AND ri.id_inspector IS NOT NULL"
            Assert.Equal(o.Uniones(0) & "," & o.Uniones(1), Escalar(SqlRi, idRemesa))
            ' Sacar una de la remesa.
            Seleccionar(GridDetalle(frm), FilaDe(GridDetalle(frm), o.Uniones(1)))
            PulsarMarcaje(frm, av, "OnSacarDeRemesaSeleccion", 2)
            Assert.Equal(CStr(o.Uniones(0)), Escalar(SqlRi, idRemesa))
            ' ITEM del cliente para el ensayo que queda en la remesa (diálogo de la remesa).
            av.Acciones("ITEM alfanumérico") = Sub(d)
                                                   Dim grids = Controles(Of DataGridView)(d)
                                                   If grids.Count = 0 Then d.Close() : Return ' aviso «ITEM guardados.»
                                                   Dim g = grids.Single()
                                                   CType(g.DataSource, DataTable).Rows(0)("cod_item") = "IT-919290"
                                                   Pulsar(d, "Guardar")
                                               End Sub
            Llamar(frm, "OnAbrirItemRemesaSeleccionada", Nothing, EventArgs.Empty)
            Assert.Equal("IT-919290", Escalar("SELECT cod_item FROM gstpr_wm_end_requeridos WHERE f_eliminar IS NULL AND id_union = @p0 AND id_end = 1", o.Uniones(0)))
            ' «Editar remesa» abre con su laboratorio, su ventana y su inspector, no con los primeros de las listas.
            Bd.Ejecutar("INSERT INTO gstpr_calidad_laboratorios (laboratorio, abreviatura) VALUES ('A-919290', 'LB')")
            Bd.Ejecutar("INSERT INTO gstpr_wm_end_ventanas (ventana_end) VALUES ('A')")
            Dim abierto = ""
            av.Acciones("Editar remesa") = Sub(d)
                                               abierto = String.Join("|", Controles(Of ComboBox)(d).Take(2).Select(Function(c) c.Text)) & "|" & Controles(Of CheckedListBox)(d).Single().CheckedItems.Count
                                               d.Close()
                                           End Sub
            PorcentajeEndDlgEditarRemesa.Mostrar(frm, CType(Valor(frm, "_funciones"), Funciones), Usuario, idRemesa)
            Assert.Equal("LAB-919290|V1|1", abierto)
            ' Lista del filtro rápido «OK sin informe (A)» con W3: «Añadir a remesa» y «Cerrar» mientras se añade;
            ' la lista sigue abierta hasta el aviso y devuelve Recargar para refrescar el marcaje.
            Seleccionar(GridDetalle(frm), FilaDe(GridDetalle(frm), o.Uniones(2)))
            PulsarMarcaje(frm, av, "OnOkSinInforme", 1)
            Dim fn = CType(Valor(frm, "_funciones"), Funciones)
            Dim opc As New PorcentajeEndDlgListaFiltrada.Opciones With {
                .Titulo = "OK sin informe (A) · Visual", .EsPendienteLaboratorio = True,
                .DtUniones = PorcentajeEndLiberacionConsultas.CargarFiltroRapidoMarcajeEnd(o.IdAsunto, Nothing, "Visual", "ok_sin_informe"),
                .OnAnadirRemesaAsync = Async Function(filas)
                                           Dim r = Await PorcentajeEndMarcajeAcciones.AnadirUnionesSeleccionRemesaAsync(fn, Usuario, filas.Select(Function(f) (f.IdUnion, f.IdEnd, f.EstadoEnd)), idRemesa, 0)
                                           Return (r.procesadas > 0, idRemesa, r.ultimoError)
                                       End Function}
            Dim lista As Form = Nothing
            ' Tras el aviso, «Cerrar» cuando la lista ya ha terminado de añadir (botón de nuevo activo).
            Dim tCerrar As New Timer With {.Interval = 100}
            AddHandler tCerrar.Tick, Sub()
                                         If lista.IsDisposed OrElse Controles(Of Button)(lista).First(Function(b) b.Text = "Añadir a remesa").Enabled Then
                                             tCerrar.Stop()
                                             If Not lista.IsDisposed Then Pulsar(lista, "Cerrar")
                                         End If
                                     End Sub
            av.Acciones("OK sin informe (A)") = Sub(d)
                                                    If lista Is Nothing Then
                                                        lista = d
                                                        d.BeginInvoke(New Action(Sub()
                                                                                     Pulsar(d, "Añadir a remesa")
                                                                                     Pulsar(d, "Cerrar")
                                                                                 End Sub))
                                                        Return
                                                    End If
                                                    d.Close() ' aviso con el título de la lista
                                                    tCerrar.Start()
                                                End Sub
            Dim resLista = PorcentajeEndDlgListaFiltrada.Mostrar(frm, opc)
            tCerrar.Dispose()
            Assert.True(resLista.Recargar)
            Assert.Equal("1", Escalar("SELECT COUNT(*) FROM gstpr_wm_end_requeridos rq JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL " &
                                      "WHERE rq.f_eliminar IS NULL AND ri.id_end_remesa = @p0 AND rq.id_union = @p1", idRemesa, o.Uniones(2)))
            Assert.Contains(av.Textos, Function(t) t.Contains("1 unión(es) añadidas a remesa."))
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J30_Excel_remesa()
        Dim o = PrepararObra(919300, 2)
        ' W2 es de 1 1/2" (texto del catálogo «1 1/2»).
        Bd.Ejecutar("UPDATE gstpr_wm_datos_caracteristicas_union_generales SET diametro = @p0 WHERE id_union = @p1",
                    Id("INSERT INTO gstpr_iso_diametros (diametro_pulgadas, diametro_centesimal) VALUES ('1 1/2', 1.5) RETURNING id_diametro"), o.Uniones(1))
        Using av As New Avisos()
            Dim frm = AbrirMarcaje(o, av)
            CType(Valor(frm, "cboEndPct100"), ComboBox).SelectedItem = "Visual"
            ' Remesa del martes 15/12/2026.
            Dim idRemesa = CrearRemesa(CType(Valor(frm, "_funciones"), Funciones), o, 1, New Date(2026, 12, 15))
            Llamar(frm, "RefrescarComboRemesaMarcaje", idRemesa)
            Seleccionar(GridDetalle(frm), 0, 1)
            av.Respuesta = DialogResult.Yes
            PulsarMarcaje(frm, av, "OnAnadirSeleccionRemesa", 2)
            Dim cod = Escalar("SELECT cod_end_remesa FROM gstpr_wm_end_remesas WHERE id_end_remesa = @p0", idRemesa)
            Dim ruta = IO.Path.Combine(EndRemesaPlantillaConsultas.AsegurarDirectorioRemesas(), cod & ".xlsx")
            If IO.File.Exists(ruta) Then IO.File.Delete(ruta)
            ' Con la cultura del programa (scripts/start.sh: es_ES), cuya semana empieza el lunes.
            Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
            Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("es-ES")
            Try
                PulsarMarcaje(frm, av, "OnExcelRemesaSeleccionada", 1)
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = cultura
            End Try
            Assert.True(IO.File.Exists(ruta), ruta)
            Dim texto = TextoXlsx(ruta)
            Assert.Contains("|martes|", texto)
            Assert.Contains("|W1|", texto)
            Assert.Contains("|W2|", texto)
            Assert.Contains(o.Codigo & "-ISO-1", texto)
            ' Ø (columna H) de W1: 2"; de W2: 1 1/2".
            Using fs = IO.File.OpenRead(ruta)
                Dim hoja = New NPOI.XSSF.UserModel.XSSFWorkbook(fs).GetSheet("END's")
                Assert.Equal(2.0, hoja.GetRow(5).GetCell(7).NumericCellValue)
                Assert.Equal(1.5, hoja.GetRow(6).GetCell(7).NumericCellValue)
            End Using
            ' Plantilla HVO PT: el encabezado se desplaza a la derecha y conserva las etiquetas OT y CLOCK.
            Bd.Ejecutar("INSERT INTO DodoM_end_remesa_plantilla_asunto (cod_plantilla, id_asunto) VALUES ('HVO_PT_TUV', @p0)", o.IdAsunto)
            Try
                If IO.File.Exists(ruta) Then IO.File.Delete(ruta)
                PulsarMarcaje(frm, av, "OnExcelRemesaSeleccionada", 1)
                Using fs = IO.File.OpenRead(ruta)
                    Dim hoja = New NPOI.XSSF.UserModel.XSSFWorkbook(fs).GetSheet("Hoja1")
                    Assert.Equal("OT", hoja.GetRow(12).GetCell(7).StringCellValue)
                    Assert.Equal("CLOCK", hoja.GetRow(14).GetCell(8).StringCellValue)
                End Using
            Finally
                Bd.Ejecutar("DELETE FROM DodoM_end_remesa_plantilla_asunto WHERE id_asunto = @p0", o.IdAsunto)
            End Try
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J31_Gestionar_informes()
        Dim o = PrepararObra(919310, 3)
        Bd.Ejecutar("DELETE FROM gstpr_wm_end_informes WHERE cod_end_informe = 'INF-919310'")
        Using av As New Avisos()
            Dim frm = AbrirMarcaje(o, av)
            Dim fn = CType(Valor(frm, "_funciones"), Funciones)
            Dim idLab = Id("INSERT INTO gstpr_calidad_laboratorios (laboratorio, abreviatura) VALUES (@p0, 'LB') RETURNING id_laboratorio", "LAB-" & o.IdAsunto)
            ' Lo que hace «Aceptar» del diálogo Informe END con un informe nuevo y resultado aceptado.
            Dim cr = PorcentajeEndMarcajeAcciones.CrearInformeEnd(fn, Usuario, o.IdAsunto, "INF-919310", idLab, New Date(2025, 4, 2))
            Assert.Equal("", cr.msg)
            Dim items = o.Uniones.Take(2).Select(Function(u) New PorcentajeEndMarcajeAcciones.MarcajeItemInforme With {.IdUnion = u, .IdEnd = 1}).ToList()
            Dim aseg = Esperado(CType(Llamar(GetType(PorcentajeEndMarcajeAcciones), "AsegurarRequeridosMarcajeAsync", fn, Usuario, items), Task(Of (IdsRequeridos As List(Of Integer), Mensaje As String))))
            Assert.Equal(2, aseg.IdsRequeridos.Count)
            Dim conReq = CType(Llamar(GetType(PorcentajeEndMarcajeAcciones), "SincronizarItemsInformeConRequeridos", fn, items, aseg.IdsRequeridos), List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme))
            Dim vinc = Esperado(PorcentajeEndMarcajeAcciones.VincularRequeridosInformeAsync(fn, Usuario, o.IdAsunto, cr.ok, aseg.IdsRequeridos))
            Assert.Equal(2, vinc.Item1)
            Dim apl = PorcentajeEndMarcajeAcciones.AplicarResultadoInformeMarcaje(fn, Usuario, cr.ok, conReq, 1, -1, True, Nothing, True)
            Assert.Equal(2, apl.Marcados)
            Assert.Empty(av.Textos)
            Assert.Equal(o.Uniones(0) & "," & o.Uniones(1),
                         Escalar("SELECT GROUP_CONCAT(rq.id_union ORDER BY rq.id_union) FROM gstpr_wm_end_requeridos rq JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL " &
                                 "WHERE rq.f_eliminar IS NULL AND ri.id_end_informe = @p0 AND rq.liberado = '1'", cr.ok))
            ' El detalle del marcaje recargado muestra las dos con informe.
            Llamar(frm, "RefrescarComboInformeMarcaje", cr.ok)
            Llamar(frm, "OnCargarDetalle", Nothing, EventArgs.Empty)
            Esperar(Function() Not CBool(Valor(frm, "_cargando")) AndAlso CStr(GridDetalle(frm).Rows(FilaDe(GridDetalle(frm), o.Uniones(0))).Cells("Visual_informe").Value) <> "", 15000)
            Assert.Equal("INF-919310", CStr(GridDetalle(frm).Rows(FilaDe(GridDetalle(frm), o.Uniones(0))).Cells("Visual_informe").Value))
            ' «Añadir selección a informe» con W3: el diálogo graba ACEPTADO y cierra, el marcaje avisa del vínculo y «Deshacer» lo quita.
            av.Respuesta = DialogResult.Yes
            av.Acciones("Informe END - resultados") = Sub(d)
                                                          If Not Controles(Of Button)(d).Any(Function(b) b.Text = "Continuar") Then d.DialogResult = DialogResult.Yes : d.Close() : Return
                                                          Pulsar(d, "Continuar")
                                                          Pulsar(d, "ACEPTADO")
                                                          d.BeginInvoke(New Action(Sub() Pulsar(d, "Cerrar")))
                                                      End Sub
            CType(Valor(frm, "cboEndPct100"), ComboBox).SelectedItem = "Visual"
            Seleccionar(GridDetalle(frm), FilaDe(GridDetalle(frm), o.Uniones(2)))
            PulsarMarcaje(frm, av, "OnAnadirSeleccionInforme", 3)
            Assert.Contains(av.Textos, Function(t) t.Contains("Informe INF-919310: 1 unión(es) vinculada(s)"))
            Const SqlW3 = "SELECT COUNT(*) FROM gstpr_wm_end_requeridos rq JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL " &
                          "WHERE rq.f_eliminar IS NULL AND rq.id_union = @p0 AND ri.id_end_informe = @p1"
            Assert.Equal("1", Escalar(SqlW3, o.Uniones(2), cr.ok))
            PulsarMarcaje(frm, av, "OnDeshacer", 2)
            Assert.Equal("0", Escalar(SqlW3, o.Uniones(2), cr.ok))
            ' RECHAZADO sin sector: el aviso sale antes de vincular W3 y el diálogo se cancela sin vínculo.
            Dim dlgInf As Form = Nothing
            av.Acciones("Informe END - resultados") = Sub(d)
                                                          If Controles(Of Button)(d).Any(Function(b) b.Text = "Continuar") Then
                                                              dlgInf = d : Pulsar(d, "Continuar") : Pulsar(d, "RECHAZADO")
                                                              d.BeginInvoke(New Action(Sub() Pulsar(d, "Cerrar")))
                                                              Return
                                                          End If
                                                          d.DialogResult = DialogResult.Yes : d.Close()
                                                          If av.Textos.Last().Contains("Marque al menos un sector") Then dlgInf.DialogResult = DialogResult.Cancel
                                                      End Sub
            Seleccionar(GridDetalle(frm), FilaDe(GridDetalle(frm), o.Uniones(2)))
            PulsarMarcaje(frm, av, "OnAnadirSeleccionInforme", 2)
            Assert.Contains(av.Textos, Function(t) t.Contains("Marque al menos un sector"))
            Assert.Equal("0", Escalar(SqlW3, o.Uniones(2), cr.ok))
            ' «Revertir rechazo» con la lista ordenada por unión (W2 arriba): solo se revierte la fila marcada.
            Bd.Ejecutar("DELETE FROM gstpr_wm_end_sectores WHERE e_crear = 'J31'")
            For Each u In o.Uniones.Take(2)
                Dim idReq = Id("SELECT id_end_requerido FROM gstpr_wm_end_requeridos WHERE f_eliminar IS NULL AND id_end = 1 AND id_union = @p0", u)
                Bd.Ejecutar("UPDATE gstpr_wm_end_requeridos SET liberado = '0' WHERE id_end_requerido = @p0", idReq)
                Bd.Ejecutar("INSERT INTO gstpr_wm_end_sectores (id_end_requerido_r_i, id_end_requerido, resultado, e_crear, f_crear) " &
                            "SELECT id_end_requerido_r_i, @p0, '2', 'J31', NOW() FROM gstpr_wm_end_requeridos_r_i WHERE f_eliminar IS NULL AND id_end_requerido = @p0 AND id_end_informe = @p1", idReq, cr.ok)
            Next
            av.Acciones("Revertir rechazo") = Sub(d)
                                                  Dim grids = Controles(Of DataGridView)(d)
                                                  If grids.Count = 0 Then d.DialogResult = DialogResult.Yes : d.Close() : Return
                                                  Dim g = grids.Single()
                                                  g.Sort(g.Columns("union"), System.ComponentModel.ListSortDirection.Descending)
                                                  Pulsar(d, "Desmarcar")
                                                  g.Rows(0).Cells("sel").Value = True
                                                  d.BeginInvoke(New Action(Sub() Pulsar(d, "Revertir a aceptado")))
                                              End Sub
            PorcentajeEndDlgRevertirRechazo.Mostrar(frm, fn, Usuario, cr.ok, "INF-919310")
            Assert.Equal(CStr(o.Uniones(0)), Escalar("SELECT GROUP_CONCAT(DISTINCT rq.id_union) FROM gstpr_wm_end_sectores s JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = s.id_end_requerido " &
                                                     "WHERE s.f_eliminar IS NULL AND s.resultado = 2 AND rq.f_eliminar IS NULL AND rq.id_end = 1 AND rq.id_union IN (@p0, @p1)", o.Uniones(0), o.Uniones(1)))
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J32_Subir_y_ver_PDF_informe()
        Dim o = PrepararObra(919320, 1)
        Bd.Ejecutar("DELETE FROM gstpr_wm_end_informes WHERE cod_end_informe = 'INF-919320'")
        Using av As New Avisos()
            Dim frm = AbrirMarcaje(o, av)
            Dim fn = CType(Valor(frm, "_funciones"), Funciones)
            Dim idLab = Id("INSERT INTO gstpr_calidad_laboratorios (laboratorio, abreviatura) VALUES (@p0, 'LB') RETURNING id_laboratorio", "LAB-" & o.IdAsunto)
            Dim idInforme = PorcentajeEndMarcajeAcciones.CrearInformeEnd(fn, Usuario, o.IdAsunto, "INF-919320", idLab, New Date(2025, 4, 2)).ok
            Dim ruta = IO.Path.Combine(IO.Path.GetTempPath(), "INF-919320_2025-04-02.pdf")
            EscribirPdf(ruta, "Informe INF-919320 Laboratorio LAB-919320 " & o.Codigo & "-ISO-1 W1")
            ' Lectura del PDF (nombre y texto) y datos iniciales para confirmar.
            Dim analisis = PorcentajeEndInformePdfScan.Analizar(ruta, fn, o.IdAsunto, 1)
            Assert.Equal("INF-919320", analisis.CodInforme)
            Assert.Equal(New Date(2025, 4, 2), CDate(analisis.FechaInforme))
            Assert.Contains("LAB-919320", PorcentajeEndInformePdfScan.LeerTextoPdf(ruta, 2))
            ' Un título en palabras tras «Informe» no sustituye al código del nombre del fichero.
            EscribirPdf(ruta, "Informe de ensayo INF-919320 Laboratorio LAB-919320 " & o.Codigo & "-ISO-1 W1")
            Assert.Equal("INF-919320", PorcentajeEndInformePdfScan.Analizar(ruta, fn, o.IdAsunto, 1).CodInforme)
            ' Subida al servidor documental (SFTP local) y registro del upload.
            Dim subida = PorcentajeEndMarcajeAcciones.SubirPdfInformeEndDesdeRuta(o.IdAsunto, Usuario, 1, idInforme, ruta)
            Assert.Equal("", subida.mensaje)
            Assert.True(subida.idUpload > 0)
            ' «Ver PDF»: lo baja del SFTP a C:\Gestor_Documental\Descargas\ (abrirlo necesita un visor).
            Dim descarga = IO.Path.Combine(Environment.CurrentDirectory, "C:\Gestor_Documental\Descargas\", subida.idUpload & ".pdf")
            If IO.File.Exists(descarga) Then IO.File.Delete(descarga)
            Dim msgVer = PorcentajeEndMarcajeAcciones.AbrirPdfInformeEnd(o.IdAsunto, Usuario, 1, fn, idInforme, False, 0, frm)
            Assert.True(IO.File.Exists(descarga), descarga & " " & msgVer)
            Assert.Equal(New IO.FileInfo(ruta).Length, New IO.FileInfo(descarga).Length)
            ' La confirmación de datos del PDF abre con el laboratorio dado, no con el primero de la lista.
            Bd.Ejecutar("INSERT INTO gstpr_calidad_laboratorios (laboratorio, abreviatura) VALUES ('A-919320', 'LB')")
            Assert.Equal(idLab, PorcentajeEndDlgConfirmarPdf.Mostrar(frm, "", analisis, "", Date.Today, idLab, PorcentajeEndAsuntoConsultas.CargarLaboratoriosEnd(), fn).IdLaboratorio)
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J33_Notas_y_tareas_de_seguimiento()
        Dim o = PrepararObra(919330, 2)
        Using av As New Avisos()
            Dim frm = AbrirMarcaje(o, av)
            Dim dgv = GridDetalle(frm)
            CType(Valor(frm, "cboEndPct100"), ComboBox).SelectedItem = "Visual"
            Seleccionar(dgv, FilaDe(dgv, o.Uniones(1)))
            Llamar(frm, "OnNuevaNota", Nothing, EventArgs.Empty)
            CType(Valor(frm, "txtNotaTexto"), TextBox).Text = "Repasar W2"
            Llamar(frm, "OnGuardarNota", Nothing, EventArgs.Empty)
            Esperar(Function() Escalar("SELECT COUNT(*) FROM DodoM_end_nota_operativa WHERE id_asunto = @p0", o.IdAsunto) = "1", 10000)
            Assert.Equal("UNION:" & o.Uniones(1) & ":1:Repasar W2:2",
                         Escalar("SELECT CONCAT_WS(':', ambito_tipo, id_union, id_end, texto, prioridad) FROM DodoM_end_nota_operativa WHERE id_asunto = @p0", o.IdAsunto))
            ' «Añadir tarea» sobre la unión: el diálogo de tarea se rellena y se guarda.
            av.Acciones("Nueva tarea pendiente") = Sub(d)
                                                      Controles(Of TextBox)(d).First(Function(t) t.Multiline).Text = "Pedir Rx W2"
                                                      Pulsar(d, "Guardar")
                                                  End Sub
            Llamar(frm, "OnAnadirTareaPendienteContextual", Nothing, EventArgs.Empty)
            Esperar(Function() Escalar("SELECT COUNT(*) FROM DodoM_tarea_pendiente WHERE id_asunto = @p0", o.IdAsunto) = "1", 10000)
            Assert.Equal("UNION:" & o.Uniones(1) & ":Pedir Rx W2:" & Usuario,
                         Escalar("SELECT CONCAT_WS(':', origen_tipo, id_union, texto, e_crear) FROM DodoM_tarea_pendiente WHERE id_asunto = @p0", o.IdAsunto))
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J34_Excel_detalle_proyecto_y_Welding_Book()
        Dim o = PrepararObra(919340, 3)
        ' Combinación WPS (otra) de la especificación y el tipo de unión, como la graba «Crear» (J49); W1 soldada sin WPS.
        Dim idWpsC = Id("INSERT INTO gstpr_calidad_wps (procedimiento) VALUES (@p0) RETURNING id_wps", "WPSC-" & o.IdAsunto)
        Bd.Ejecutar("INSERT INTO DodoM_combinaciones_wps_hash (id_wps, id_especificacion, id_tipo_union, f_crear) VALUES (@p0, @p1, @p2, NOW())", idWpsC, o.IdEsp, o.IdTipoUnion)
        Bd.Ejecutar("UPDATE gstpr_wm_datos_produccion_union p JOIN gstpr_wm_uniones u ON u.id_union = p.id_union SET p.wps = NULL WHERE u.id_isometrico = @p0 AND u.cod_union = 'W1'", o.IdIso)
        ' Cada WPS con su aporte: W1 lleva el de la combinación; W2 y W3, el del WPS de su soldadura.
        For Each w In {o.IdWps, idWpsC}
            Bd.Ejecutar("UPDATE gstpr_calidad_wps SET metal_aportacion_varilla = @p1 WHERE id_wps = @p0", w, Id("INSERT INTO gstpr_calidad_material_base (material_base) VALUES (@p0) RETURNING id_material_base", "AP" & w))
        Next
        ' Línea del isométrico con su fluido en la copia de líneas, que se une por el número de línea: SERVICIO lo muestra.
        Dim idLinea = Id("INSERT INTO gstpr_iso_linea (linea, id_asunto, id_n_linea) VALUES ('L1', @p0, @p0) RETURNING id_linea", o.IdAsunto)
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_isometrico_generales (id_isometrico, linea) VALUES (@p0, @p1)", o.IdIso, idLinea)
        Bd.Ejecutar("INSERT INTO gstpr_iso_linea_copy1 (id_n_linea, id_circ_fluido) VALUES (@p0, @p1)", o.IdAsunto, Id("INSERT INTO DodoM_lineaswm_fluidos (cod_circ_fluido) VALUES (@p0) RETURNING id_circ_fluido", "FL" & o.IdAsunto))
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "j19_wb")
        IO.Directory.CreateDirectory(dir)
        Dim rDetalle = IO.Path.Combine(dir, "detalle919340.xlsx"), rWb = IO.Path.Combine(dir, "wb919340.xlsx")
        For Each f In {rDetalle, rWb}
            If IO.File.Exists(f) Then IO.File.Delete(f)
        Next
        Using av As New Avisos()
            Dim frm = AbrirMarcaje(o, av, New ArrayList From {"descargar_excel_porcentajeend_marcaje_detalle"})
            av.Respuesta = DialogResult.Yes
            av.Acciones("Guardar Excel detalle Marcaje END") = Sub(d) GuardarComo(d, rDetalle)
            av.Acciones("Guardar Welding Book completo") = Sub(d) GuardarComo(d, rWb)
            Llamar(frm, "OnExcelDetalleProyecto", Nothing, EventArgs.Empty)
            Esperar(Function() IO.File.Exists(rDetalle) AndAlso CInt(Valor(frm, "_excelDetalleProyectoEnCurso")) = 0, 30000)
            Llamar(frm, "OnWeldingBookRapido", Nothing, EventArgs.Empty)
            Esperar(Function() IO.File.Exists(rWb) AndAlso CInt(Valor(frm, "_weldingBookEnCurso")) = 0, 30000)
            Dim detalle = TextoXlsx(rDetalle)
            For Each w In {"W1", "W2", "W3"}
                Assert.Contains("|" & w & "|", detalle)
            Next
            Dim wb = TextoXlsx(rWb)
            Assert.Contains(o.Codigo & "-ISO-1", wb)
            Assert.Contains("S" & o.IdAsunto, wb)
            Assert.Contains("|WPS-" & o.IdAsunto & "|", wb)
            Assert.Contains("|WPSC-" & o.IdAsunto & "|", wb)
            Assert.Contains("|AP" & o.IdWps & "|", wb)
            Assert.Contains("|AP" & idWpsC & "|", wb)
            Assert.Contains("|FL" & o.IdAsunto & "|", wb)
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J35_Saltos_a_ventanas_relacionadas()
        Dim o = PrepararObra(919350, 2)
        Using av As New Avisos()
            Dim frm = AbrirMarcaje(o, av, New ArrayList From {"acceso_form_porcentajeend_informeareas", "acceso_form_configurar_porcentaje_end"})
            Llamar(frm, "OnAbrirEnsayos", Nothing, EventArgs.Empty)
            Llamar(frm, "OnAbrirInformeAreas", Nothing, EventArgs.Empty)
            Llamar(frm, "OnAbrirEspecificacion", Nothing, EventArgs.Empty)
            Esperar(Function() False, 3000)
            Dim abiertas = Application.OpenForms.Cast(Of Form)().ToList()
            Dim ens = abiertas.OfType(Of Ensayos)().Single()
            Dim ia = abiertas.OfType(Of PorcentajeEnd_InformeAreas)().Single()
            Dim esp = abiertas.OfType(Of Configurar_Porcentaje_End)().Single()
            Assert.Equal(o.IdAsunto, CInt(ens.asunto_))
            Assert.Equal(o.IdAsunto, ia._asunto)
            Assert.True(esp.ModoMarcaje)
            Assert.Contains(o.Codigo, esp.Text)
            Assert.DoesNotContain(av.Textos, Function(t) t.Contains("Error") OrElse t.Contains("Excepcion"))
            For Each f In abiertas.Where(Function(x) x IsNot frm) : f.Close() : Next
            frm.Close()
        End Using
    End Sub

    ' ============================ 3b. Alcance END ============================

    ''' <summary>Alcance END abierto con Visual marcado en todas las uniones y un técnico de zona.</summary>
    Private Shared Function AbrirAlcanceConsultado(o As Obra, av As Avisos) As PorcentajeEnd_Alcance
        Bd.Ejecutar("INSERT INTO DodoM_asunto_pe_zona_tecnico (id_asunto, id_contrato_unidad, cod_empleado, nombre_tecnico, activo, f_crear) VALUES (@p0, 0, @p1, 'TECNICO', 1, NOW())", o.IdAsunto, o.CodSoldador)
        For Each u In o.Uniones
            Bd.Ejecutar("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, e_crear, f_crear) VALUES (@p0, 1, @p1, NOW())", u, Usuario)
        Next
        Dim f As New PorcentajeEnd_Alcance With {._asunto = o.IdAsunto, ._auth_id = Usuario, ._id_cliente = 1, ._permisos = New ArrayList()}
        av.Conservar(f)
        f.Show()
        Dim clb = CType(Valor(f, "clbEnds"), CheckedListBox)
        Esperar(Function() clb.Items.Count > 0 AndAlso CType(Valor(f, "cboTecnico"), ComboBox).Items.Count > 1)
        clb.SetItemChecked(clb.Items.Cast(Of Object)().ToList().FindIndex(Function(x) x.ToString() = "Visual"), True)
        Llamar(f, "OnConsultar", Nothing, EventArgs.Empty)
        Esperar(Function() Not CBool(Valor(f, "_consultaEnCurso")))
        Return f
    End Function

    <Fact>
    Public Sub J36_Generar_y_eliminar_alcance()
        Dim o = PrepararObra(919360, 3)
        Using av As New Avisos()
            Dim f = AbrirAlcanceConsultado(o, av)
            Dim dgv = CType(Valor(f, "dgv"), DataGridView)
            Assert.Equal(3, dgv.Rows.Count)
            CType(Valor(f, "cboTecnico"), ComboBox).SelectedIndex = 1
            CType(Valor(f, "txtNombreAlcance"), TextBox).Text = "Alcance J36"
            Llamar(f, "OnGenerar", Nothing, EventArgs.Empty)
            Assert.Contains(av.Textos, Function(t) t.Contains("Alcance generado: Alcance J36"))
            Dim idAlcance = Escalar("SELECT id_alcance FROM DodoM_porcentaje_end_alcance WHERE f_eliminar IS NULL AND id_asunto = @p0 AND nombre = 'Alcance J36'", o.IdAsunto)
            Assert.Equal(o.CodSoldador.ToString(), Escalar("SELECT cod_empleado FROM DodoM_porcentaje_end_alcance WHERE id_alcance = @p0", idAlcance))
            Assert.Equal(EnLista(o.Uniones), Escalar("SELECT GROUP_CONCAT(id_union ORDER BY id_union) FROM DodoM_porcentaje_end_alcance_union WHERE f_eliminar IS NULL AND id_alcance = @p0", idAlcance))
            ' Con sus requeridos, una unión del alcance eliminada después sale del pendiente del técnico y del alcance guardado.
            Bd.Ejecutar("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, f_crear) SELECT id_union, id_end, NOW() FROM DodoM_porcentaje_end_alcance_union WHERE id_alcance = @p0", idAlcance)
            Bd.Ejecutar("UPDATE gstpr_wm_uniones SET f_eliminar = NOW() WHERE id_union = @p0", o.Uniones(0))
            Dim tecnico = CStr(Escalar("SELECT nombre_tecnico FROM DodoM_porcentaje_end_alcance WHERE id_alcance = @p0", idAlcance))
            Assert.Equal(2, PorcentajeEndAlcancePersistencia.CargarGridPendienteTecnico(o.IdAsunto, tecnico).Rows.Count)
            Assert.Equal(2, PorcentajeEndAlcancePersistencia.CargarGridAlcance(CInt(idAlcance)).Rows.Count)
            ' Eliminar el alcance guardado (seleccionado en su combo, con confirmación).
            av.Respuesta = DialogResult.Yes
            Llamar(f, "OnEliminarAlcance", Nothing, EventArgs.Empty)
            Esperar(Function() False, 500)
            Assert.Equal("0", Escalar("SELECT COUNT(*) FROM DodoM_porcentaje_end_alcance WHERE f_eliminar IS NULL AND id_asunto = @p0", o.IdAsunto))
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Reglas_Alcance_batch_al_10_solo_lista_la_recomendada()
        ' Dos uniones con Rx requerido y regla del 10 %: al meterlas en batch solo la primera
        ' (recomendada del batch) sigue en el alcance de Rx.
        Dim o = PrepararObra(919362, 2)
        For Each u In o.Uniones
            Bd.Ejecutar("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, e_crear, f_crear) VALUES (@p0, 3, @p1, NOW())", u, Usuario)
        Next
        Bd.Ejecutar("CALL asignar_etiquetas_batch()")
        Using av As New Avisos()
            Dim f = AbrirAlcanceConsultado(o, av)
            Dim clb = CType(Valor(f, "clbEnds"), CheckedListBox)
            clb.SetItemChecked(clb.Items.Cast(Of Object)().ToList().FindIndex(Function(x) x.ToString() = "Visual"), False)
            clb.SetItemChecked(clb.Items.Cast(Of Object)().ToList().FindIndex(Function(x) x.ToString() = "Rx"), True)
            Llamar(f, "OnConsultar", Nothing, EventArgs.Empty)
            Esperar(Function() Not CBool(Valor(f, "_consultaEnCurso")))
            Dim dgv = CType(Valor(f, "dgv"), DataGridView)
            Assert.Equal({o.Uniones(0)}, dgv.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CInt(r.Cells("id_union").Value)).ToArray())
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J37_Imprimir_alcance()
        Dim o = PrepararObra(919370, 2)
        Using av As New Avisos()
            Dim f = AbrirAlcanceConsultado(o, av)
            CType(Valor(f, "cboTecnico"), ComboBox).SelectedIndex = 1
            CType(Valor(f, "txtNombreAlcance"), TextBox).Text = "Alcance J37"
            Llamar(f, "OnGenerar", Nothing, EventArgs.Empty)
            Dim idAlcance = Escalar("SELECT id_alcance FROM DodoM_porcentaje_end_alcance WHERE f_eliminar IS NULL AND id_asunto = @p0", o.IdAsunto)
            Dim carpeta = IO.Path.Combine(Environment.CurrentDirectory, "C:\Solvirel_dodom\alcances\")
            Dim base = IO.Path.Combine(carpeta, "Alcance_" & idAlcance & "_Alcance_J37")
            For Each ext In {".xlsx", ".pdf"}
                If IO.File.Exists(base & ext) Then IO.File.Delete(base & ext)
            Next
            Llamar(f, "OnImprimir", Nothing, EventArgs.Empty)
            Assert.StartsWith("Impresión OK", CType(Valor(f, "lblEstado"), Control).Text)
            Assert.True(IO.File.Exists(base & ".pdf"), base & ".pdf")
            Dim texto = TextoXlsx(base & ".xlsx")
            Assert.Contains("|W1|", texto)
            Assert.Contains("|W2|", texto)
            f.Close()
        End Using
    End Sub

    ' ============================ 3c. Uniones y reglas % END ============================

    Private Shared Function AbrirConfigUniones(o As Obra, av As Avisos) As PorcentajeEnd_ConfigUniones
        Dim f As New PorcentajeEnd_ConfigUniones With {.Name = "PorcentajeEnd_ConfigUniones", ._asunto = o.IdAsunto, ._auth_id = Usuario, ._id_cliente = 1, ._permisos = New ArrayList()}
        av.Conservar(f)
        f.Show()
        Esperar(Function() CType(Valor(f, "dgv"), DataGridView).Rows.Count >= o.Uniones.Count, 15000)
        Return f
    End Function

    <Fact>
    Public Sub J38_Editar_caracteristicas_de_uniones()
        Dim o = PrepararObra(919380, 3)
        Dim idDiam4 = Id("INSERT INTO gstpr_iso_diametros (diametro_pulgadas, diametro_centesimal) VALUES ('4', 4) RETURNING id_diametro")
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_configuracion (id_union, id_material1) VALUES (@p0, @p1)", o.Uniones(0), o.IdMat)
        Using av As New Avisos()
            Dim f = AbrirConfigUniones(o, av)
            Dim dgv = CType(Valor(f, "dgv"), DataGridView)
            Seleccionar(dgv, 0, 1)
            Dim ids = dgv.SelectedRows.Cast(Of DataGridViewRow)().Select(Function(r) CInt(r.Cells("id_union").Value)).OrderBy(Function(x) x).ToList()
            CType(Valor(f, "cboDiametro"), ComboBox).SelectedValue = idDiam4
            CType(Valor(f, "chkDiametro"), CheckBox).Checked = True
            av.Respuesta = DialogResult.Yes
            Llamar(f, "OnGuardarSeleccion", Nothing, EventArgs.Empty)
            Const SqlDiam = "SELECT GROUP_CONCAT(g.diametro ORDER BY g.id_union) FROM gstpr_wm_datos_caracteristicas_union_generales g WHERE g.f_eliminar IS NULL AND g.id_union IN "
            Assert.Equal(idDiam4 & "," & idDiam4, Escalar(SqlDiam & "(" & EnLista(ids) & ")"))
            Assert.Equal(CStr(o.IdDiam), Escalar(SqlDiam & "(" & EnLista(o.Uniones.Except(ids)) & ")"))
            ' Deshacer la última aplicación devuelve el diámetro anterior.
            av.Respuesta = DialogResult.Yes
            Llamar(f, "OnDeshacerUltimo", Nothing, EventArgs.Empty)
            Assert.Equal(String.Join(",", Enumerable.Repeat(o.IdDiam, 3)), Escalar(SqlDiam & "(" & EnLista(o.Uniones) & ")"))
            f.Close()
            ' «Propagar» con W1 seleccionada y el editor aún vacío no pisa los elementos guardados de W1.
            Dim f2 = AbrirConfigUniones(o, av)
            Llamar(f2, "OnPropagarElementos", Nothing, EventArgs.Empty)
            Assert.Equal(CStr(o.IdMat), Escalar("SELECT id_material1 FROM gstpr_wm_datos_caracteristicas_union_configuracion WHERE f_eliminar IS NULL AND id_union = @p0", o.Uniones(0)))
            f2.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J39_Lista_de_uniones_del_isometrico()
        Dim o = PrepararObra(919390, 2)
        Dim idMot = Id("INSERT INTO DodoM_motivos_genericos_nueva_union (descripcion) VALUES ('J39 union omitida en plano') RETURNING id_motivo_nueva_union")
        Using av As New Avisos()
            Dim f = AbrirConfigUniones(o, av)
            Dim dgv = CType(Valor(f, "dgv"), DataGridView)
            Const SqlUniones = "SELECT GROUP_CONCAT(CONCAT(cod_union, IF(f_eliminar IS NULL, '', '(baja)')) ORDER BY id_union) FROM gstpr_wm_uniones WHERE id_isometrico = @p0"
            ' Nueva unión al final de la cadena del isométrico, con motivo.
            CType(Valor(f, "tbUnion"), TextBox).Text = "W9"
            CType(Valor(f, "cboMotivoNuevaUnion"), ComboBox).SelectedValue = idMot
            Seleccionar(dgv, 0)
            Llamar(f, "OnNuevaUnionAlFinal", Nothing, EventArgs.Empty)
            Assert.Equal("W1,W2,W9", Escalar(SqlUniones, o.IdIso))
            Dim idW9 = CInt(Escalar("SELECT id_union FROM gstpr_wm_uniones WHERE id_isometrico = @p0 AND cod_union = 'W9'", o.IdIso))
            Assert.Equal("1:" & idMot, Escalar("SELECT CONCAT(is_nueva, ':', id_motivo_nueva_union) FROM gstpr_wm_datos_uniones_cortadas WHERE id_union = @p0", idW9))
            ' Renombrar W9 -> W3 (InputBox y confirmación), eliminarla y restaurarla.
            av.Acciones("Renombrar unión") = Sub(d) ResponderInputBox(d, "W3")
            Llamar(f, "OnRenombrarUnionClick", Nothing, EventArgs.Empty)
            Assert.Equal("W1,W2,W3", Escalar(SqlUniones, o.IdIso))
            av.Respuesta = DialogResult.Yes
            Llamar(f, "OnEliminarUnionClick", Nothing, EventArgs.Empty)
            Assert.Equal("W1,W2,W3(baja)", Escalar(SqlUniones, o.IdIso))
            ' Su estado activo pasa a 2 (baja): el estado anterior se retira con f_eliminar y e_eliminar.
            Assert.Equal("2", Escalar("SELECT id_estado_activo FROM gstpr_wm_datos_estados_union WHERE f_eliminar IS NULL AND id_union = @p0", idW9))
            Llamar(f, "CargarUnionesEliminadas")
            Dim dgvE = CType(Valor(f, "dgvEliminadas"), DataGridView)
            Dim fila = dgvE.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id_union").Value) = idW9)
            dgvE.CurrentCell = fila.Cells(dgvE.Columns.Cast(Of DataGridViewColumn)().First(Function(c) c.Visible).Index)
            Llamar(f, "OnRestaurarEliminada", Nothing, EventArgs.Empty)
            Assert.Equal("W1,W2,W3", Escalar(SqlUniones, o.IdIso))
            Assert.Equal("1", Escalar("SELECT id_estado_activo FROM gstpr_wm_datos_estados_union WHERE f_eliminar IS NULL AND id_union = @p0", idW9))
            Assert.Equal("ELIMINAR,RENOMBRAR,RESTAURAR", Escalar("SELECT GROUP_CONCAT(accion ORDER BY accion) FROM DodoM_wm_union_baja_hist WHERE id_union = @p0", idW9))
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J40_Lista_de_uniones_incompletas()
        Dim o = PrepararObra(919400, 2)
        ' La segunda unión recibe su schedule: ya no queda pendiente.
        Dim idSch = Id("INSERT INTO gstpr_iso_schedule (`schedule`) VALUES ('40') RETURNING id_schedule")
        Bd.Ejecutar("UPDATE gstpr_wm_datos_caracteristicas_union_generales SET `schedule` = @p0 WHERE id_union = @p1", idSch, o.Uniones(1))
        Using av As New Avisos()
            Dim f As New Uniones_incompletas(o.IdAsunto.ToString(), Usuario, "1") With {._permisos = New ArrayList From {"acceso_form_gestion_uniones"}}
            av.Conservar(f)
            f.Show()
            Dim g = Controles(Of DataGridView)(f).Single()
            Assert.Equal(1, g.Rows.Count)
            Assert.Equal("W1", CStr(g.Rows(0).Cells("cod_union").Value))
            Assert.Equal("PTE", CStr(g.Rows(0).Cells("schedule").Value))
            ' Un clic en la fila abre la gestión de uniones del isométrico.
            f.abrir_gestion_uniones(g, New DataGridViewCellEventArgs(3, 0))
            Dim gu = Application.OpenForms.OfType(Of Gestion_Uniones)().Single()
            Assert.Equal(o.IdIso, gu.id_isometrico)
            gu.Close()
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J41_Reglas_porcentaje_END_del_asunto()
        Dim o = PrepararObra(919410, 2)
        Bd.Ejecutar("DELETE FROM dodom_especificacion_porcentaje_end WHERE id_asunto = @p0", o.IdAsunto)
        Bd.Ejecutar("DELETE FROM DodoM_asunto_pe_ut_rx_regla WHERE id_asunto = @p0", o.IdAsunto)
        Using av As New Avisos()
            Dim f As New Configurar_Porcentaje_End With {._asunto = o.IdAsunto, ._auth_id = Usuario, ._id_cliente = "1",
                ._permisos = New ArrayList From {Configurar_Porcentaje_End.SlugPermisoEditar, Configurar_Porcentaje_End.SlugPermisoValidar}}
            av.Conservar(f)
            f.Show()
            Dim clbEnd = CType(CType(Valor(f, "_checkedLists"), IDictionary)(4), CheckedListBox)
            Esperar(Function() clbEnd.Items.Count > 0)
            ' Añadir combinaciones: Rx y Visual al 25 %.
            For i = 0 To clbEnd.Items.Count - 1
                If {"Rx", "Visual"}.Contains(clbEnd.Items(i).ToString()) Then clbEnd.SetItemChecked(i, True)
            Next
            CType(Valor(f, "nudPorcentaje"), NumericUpDown).Value = 25D
            Llamar(f, "OnAnadirCombinaciones", Nothing, EventArgs.Empty)
            Assert.Contains(av.Textos, Function(t) t.Contains("2 regla(s) añadida(s)."))
            Const SqlReglas = "SELECT GROUP_CONCAT(CONCAT_WS(':', id_end, porcentaje, IF(e_validar IS NULL, '-', 'v')) ORDER BY id_end) FROM dodom_especificacion_porcentaje_end WHERE f_eliminar IS NULL AND id_asunto = @p0"
            Assert.Equal("1:25.0000:-,3:25.0000:-", Escalar(SqlReglas, o.IdAsunto))
            ' Modificar % de la regla de Rx y validar las dos.
            Dim dgvR = CType(Valor(f, "dgvReglas"), DataGridView)
            Seleccionar(dgvR, dgvR.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("cod_end").Value) = "Rx").Index)
            CType(Valor(f, "nudPorcentaje"), NumericUpDown).Value = 50D
            av.Respuesta = DialogResult.Yes
            Llamar(f, "OnModificarPorcentaje", Nothing, EventArgs.Empty)
            Seleccionar(dgvR, 0, 1)
            Llamar(f, "OnValidarReglas", Nothing, EventArgs.Empty)
            Assert.Equal("1:25.0000:v,3:50.0000:v", Escalar(SqlReglas, o.IdAsunto))
            ' Reglas de técnica Rx/PAUT por defecto del asunto, sembradas al abrir.
            Assert.Equal("5", Escalar("SELECT COUNT(*) FROM DodoM_asunto_pe_ut_rx_regla WHERE f_eliminar IS NULL AND id_asunto = @p0", o.IdAsunto))
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J42_Informe_de_areas_y_analisis()
        Dim o = PrepararObra(919420, 4)
        For Each u In o.Uniones.Take(2)
            Bd.Ejecutar("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, e_crear, f_crear) VALUES (@p0, 1, @p1, NOW())", u, Usuario)
        Next
        Dim ruta = IO.Path.Combine(IO.Path.GetTempPath(), "j19_wb", "remesas919420.xlsx")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ruta))
        If IO.File.Exists(ruta) Then IO.File.Delete(ruta)
        ' Una remesa de hoy con las dos uniones marcadas, para el cuadro de remesas.
        Dim fn As New Funciones(o.IdAsunto.ToString(), Usuario, "1")
        Dim idRemesa = CrearRemesa(fn, o, 1, Date.Today)
        Esperado(PorcentajeEndMarcajeAcciones.AnadirUnionesSeleccionRemesaAsync(fn, Usuario, {(o.Uniones(0), 1, "marcado"), (o.Uniones(1), 1, "marcado")}, idRemesa, 0))
        Dim codRemesa = Escalar("SELECT cod_end_remesa FROM gstpr_wm_end_remesas WHERE id_end_remesa = @p0", idRemesa)
        ' W1 con informe aceptado (ningún sector rechazado suyo) y, en otro asunto, un sector rechazado.
        Bd.Ejecutar("DELETE FROM gstpr_wm_end_informes WHERE cod_end_informe = 'INF-919420'")
        Dim idInf = PorcentajeEndMarcajeAcciones.CrearInformeEnd(fn, Usuario, o.IdAsunto, "INF-919420", 0, New Date(2025, 4, 2)).ok
        Dim idReqW1 = Id("SELECT id_end_requerido FROM gstpr_wm_end_requeridos WHERE f_eliminar IS NULL AND id_end = 1 AND id_union = @p0", o.Uniones(0))
        Assert.Equal(1, Esperado(PorcentajeEndMarcajeAcciones.VincularRequeridosInformeAsync(fn, Usuario, o.IdAsunto, idInf, {idReqW1})).Item1)
        Dim otra = PrepararObra(919421, 1)
        Dim idReqOtra = Id("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, e_crear, f_crear) VALUES (@p0, 1, @p1, NOW()) RETURNING id_end_requerido", otra.Uniones(0), Usuario)
        Dim idRiOtra = Id("INSERT INTO gstpr_wm_end_requeridos_r_i (id_end_requerido, f_crear) VALUES (@p0, NOW()) RETURNING id_end_requerido_r_i", idReqOtra)
        Bd.Ejecutar("DELETE FROM gstpr_wm_end_sectores WHERE e_crear = 'J42'")
        Bd.Ejecutar("INSERT INTO gstpr_wm_end_sectores (id_end_requerido_r_i, id_end_requerido, resultado, e_crear, f_crear) VALUES (@p0, @p1, '0', 'J42', NOW())", idRiOtra, idReqOtra)
        Using av As New Avisos()
            Dim f As New PorcentajeEnd_InformeAreas With {._asunto = o.IdAsunto, ._auth_id = Usuario, ._id_cliente = 1}
            av.Conservar(f)
            f.Show()
            Esperar(Function() False, 2000)
            Llamar(f, "OnActualizar", Nothing, EventArgs.Empty)
            Dim tc = CType(Valor(f, "tabPrincipal"), TabControl)
            ' Análisis END: foco del alcance con el techo de ensayos por END (Rx 10 % de 4 → 1; Visual 4).
            tc.SelectedTab = CType(Valor(f, "_tabAnalisis"), TabPage)
            Esperar(Function() CBool(Valor(f, "_analisisCargado")), 20000)
            Dim filas = CType(Valor(f, "_analisisFilasAgregado"), DataTable)
            Dim req = filas.AsEnumerable().GroupBy(Function(r) CStr(r("cod_end"))).ToDictionary(Function(g) g.Key, Function(g) g.Sum(Function(r) CInt(r("uniones"))))
            Assert.Equal(4, req("Rx"))
            Assert.Equal(4, req("Visual"))
            ' Ejecución: Informe/liberadas de Visual cuenta W1.
            Assert.Equal(1, filas.AsEnumerable().Where(Function(r) Convert.ToString(r("cod_end")) = "Visual").Sum(Function(r) CInt(r("informe_liberadas"))))
            ' Spool: un segmento (el spool de las 4 uniones).
            tc.SelectedTab = CType(Valor(f, "_tabSpool"), TabPage)
            Esperar(Function() CType(Valor(f, "dgvAnalisisSpool"), DataGridView).Rows.Count > 0, 15000)
            Assert.Equal("SP01", CStr(CType(Valor(f, "dgvAnalisisSpool"), DataGridView).Rows(0).Cells("cod_spool").Value))
            ' Detalle: las dos uniones marcadas de Visual.
            tc.SelectedTab = CType(Valor(f, "_tabDetalle"), TabPage)
            Esperar(Function() CType(Valor(f, "dgvDetalle"), DataGridView).Rows.Count >= 2, 15000)
            Assert.Equal(2, CType(Valor(f, "dgvDetalle"), DataGridView).Rows.Count)
            ' Reglas %: «Calcular conteos».
            tc.SelectedTab = CType(Valor(f, "_tabCombinaciones"), TabPage)
            Esperar(Function() CBool(Valor(f, "_combinacionesCargado")), 15000)
            Llamar(f, "OnCalcularMetricasReglasClick", Nothing, EventArgs.Empty)
            Esperar(Function() CBool(Valor(f, "_combinacionesMetricasCargadas")), 15000)
            Assert.True(CBool(Valor(f, "_combinacionesMetricasCargadas")))
            ' La regla Visual cuenta W1 (informe aceptado) como ensayada, sea cual sea el otro asunto.
            Dim visual = CType(CType(Valor(f, "dgvCombinaciones"), DataGridView).DataSource, DataTable).AsEnumerable().Single(Function(r) CStr(r("cod_end")) = "Visual")
            Assert.Equal(1, CInt(visual("ensayos_realizados")))
            ' Remesas: el cuadro del rango de hoy y su exportación a Excel.
            tc.SelectedTab = CType(Valor(f, "_tabRemesas"), TabPage)
            Dim dgvRem = CType(Valor(f, "dgvRemesasResumen"), DataGridView)
            Esperar(Function() dgvRem.Rows.Count > 0, 15000)
            Assert.Equal(1, dgvRem.Rows.Count)
            av.Acciones("Save As") = Sub(d) GuardarComo(d, ruta)
            Llamar(f, "OnRemesasExportarExcel", Nothing, EventArgs.Empty)
            Esperar(Function() IO.File.Exists(ruta), 10000)
            Assert.Contains(codRemesa, TextoXlsx(ruta))
            ' Actividad: la pestaña se construye y carga el resumen.
            Assert.StartsWith("Actividad (", CType(Valor(f, "_tabActividad"), TabPage).Text)
            Assert.DoesNotContain(av.Textos, Function(t) t.Contains("Error") OrElse t.Contains("rror "))
            f.Close()
        End Using
        ' Con un técnico en el filtro, el análisis en vivo y el pivot se quedan con las uniones de su unidad.
        Bd.Ejecutar("UPDATE gstpr_wm_isometricos SET id_contrato_unidad = 7 WHERE id_isometrico = @p0", o.IdIso)
        Bd.Ejecutar("INSERT INTO DodoM_asunto_pe_zona_tecnico (id_asunto, id_contrato_unidad, cod_empleado, nombre_tecnico, activo, f_crear) VALUES (@p0, 7, @p1, 'TECNICO', 1, NOW())", o.IdAsunto, o.CodSoldador)
        Dim fTec As New PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas With {.IdAsunto = o.IdAsunto, .NombreTecnico = "TECNICO"}
        Dim cuadroTec = PorcentajeEndAnalisisAgregado.CargarCuadroAnalisisAgregadoSql(fTec, PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.Ejecucion, True)
        Assert.True(cuadroTec.TieneDatos, cuadroTec.MensajeError)
        Dim pivotTec = PorcentajeEndLiberacionAnalisis.CargarPivotAnalisisEnd(fTec)
        Assert.True(pivotTec.TienePivot, pivotTec.MensajeError)
    End Sub

    ' ============================ Reglas y avisos en que se apoyan ============================

    <Fact>
    Public Sub Reglas_Marcaje_avisos_sin_seleccion_ni_END()
        Dim o = PrepararObra(919271, 2)
        Using av As New Avisos()
            Dim frm = AbrirMarcaje(o, av)
            GridDetalle(frm).ClearSelection()
            For Each h In {"OnUnionMarcada", "OnOkSinInforme", "OnMarcarTodasPct100", "OnExcelRemesaSeleccionada", "OnVerInformeSeleccionado", "OnSubirPdfInformeSeleccionado"}
                PulsarMarcaje(frm, av, h, 1)
            Next
            Assert.Contains("Seleccione una o más uniones.", av.Textos(0))
            Assert.Contains("Seleccione un END en el combo.", av.Textos(1))
            Assert.Contains("Seleccione el tipo de END al 100%.", av.Textos(2))
            Assert.Contains("Seleccione una remesa válida en el combo.", av.Textos(3))
            Assert.Contains("Seleccione un informe válido en el combo.", av.Textos(4))
            Assert.Contains("Seleccione un informe válido en el combo.", av.Textos(5))
            ' Sin permiso, el Excel detalle del proyecto se niega y no abre el diálogo de guardar.
            Llamar(frm, "OnExcelDetalleProyecto", Nothing, EventArgs.Empty)
            Esperar(Function() av.Textos.Count >= 7, 5000)
            Assert.Equal(0, CInt(Valor(frm, "_excelDetalleProyectoEnCurso")))
            Assert.Equal("", Escalar(SqlRequeridos, o.IdAsunto))
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Reglas_OK_verbal_cuenta_como_ensayo_hecho()
        ' El OK sin informe guarda una fecha en v_b_ok: el detalle lo da por hecho (ok_sin_informe)
        ' y una unión sin OK sigue sin marcar.
        Dim o = PrepararObra(919272, 2)
        Using av As New Avisos()
            Dim frm = AbrirMarcaje(o, av)
            Dim dgv = GridDetalle(frm)
            CType(Valor(frm, "cboEndPct100"), ComboBox).SelectedItem = "Visual"
            Seleccionar(dgv, FilaDe(dgv, o.Uniones(0)))
            PulsarMarcaje(frm, av, "OnOkSinInforme", 1)
            Dim dt = PorcentajeEndLiberacionConsultas.CargarDetalleMarcajeEndAsuntoCompleto(o.IdAsunto)
            Dim estado = dt.AsEnumerable().ToDictionary(Function(r) CInt(r("id_union")), Function(r) CStr(r("Visual_estado_cod")))
            Assert.Equal("ok_sin_informe", estado(o.Uniones(0)))
            Assert.Equal("sin_marcar", estado(o.Uniones(1)))
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Reglas_UtRx_predeterminadas_se_siembran_una_vez()
        Const idAsunto = 919273
        Bd.Ejecutar("DELETE FROM DodoM_asunto_pe_ut_rx_regla WHERE id_asunto = @p0", idAsunto)
        Dim primera = PorcentajeEndUtRxReglas.CargarReglasUtRxAsunto(idAsunto)
        PorcentajeEndUtRxReglas.AsegurarReglasPredeterminadas(idAsunto, Usuario)
        Dim segunda = PorcentajeEndUtRxReglas.CargarReglasUtRxAsunto(idAsunto)
        Assert.Equal(5, primera.Count)
        Assert.Equal(primera.Select(Function(r) r.IdRegla), segunda.Select(Function(r) r.IdRegla))
        Assert.Equal("Por defecto", segunda.Last().Etiqueta)
        Assert.Equal("PAUT", segunda.Single(Function(r) r.Etiqueta = "Pipe-pipe").Resultado)
    End Sub

    <Fact>
    Public Sub Reglas_dimensiones_de_regla_por_asunto()
        ' Activar una dimensión en un asunto no cambia la de otro; END es obligatoria.
        Bd.Ejecutar("DELETE FROM DodoM_asunto_porcentaje_end_criterio WHERE id_asunto IN (919274, 919275)")
        Dim a = PorcentajeEndAsuntoConsultas.CargarCatalogoCriterios(919274)
        Assert.True(a.Single(Function(c) c.Codigo = "end").Obligatorio)
        Assert.False(a.Single(Function(c) c.Codigo = "diametro").Activo)
        Assert.False(a.Single(Function(c) c.Codigo = "soldador").VisibleUi)
        a.Single(Function(c) c.Codigo = "diametro").Activo = True
        PorcentajeEndAsuntoConsultas.GuardarCriteriosAsunto(919274, a, Usuario)
        Dim b = PorcentajeEndAsuntoConsultas.CargarCatalogoCriterios(919275)
        b.Single(Function(c) c.Codigo = "especificacion").Activo = False
        PorcentajeEndAsuntoConsultas.GuardarCriteriosAsunto(919275, b, Usuario)
        Assert.True(PorcentajeEndAsuntoConsultas.CargarCatalogoCriterios(919274).Single(Function(c) c.Codigo = "diametro").Activo)
        Assert.True(PorcentajeEndAsuntoConsultas.CargarCatalogoCriterios(919274).Single(Function(c) c.Codigo = "especificacion").Activo)
        Assert.False(PorcentajeEndAsuntoConsultas.CargarCatalogoCriterios(919275).Single(Function(c) c.Codigo = "especificacion").Activo)
        Assert.False(PorcentajeEndAsuntoConsultas.CargarCatalogoCriterios(919275).Single(Function(c) c.Codigo = "diametro").Activo)
    End Sub

    <Fact>
    Public Sub Reglas_Alcance_avisos()
        Dim o = PrepararObra(919361, 1)
        Using av As New Avisos()
            Dim f = AbrirAlcanceConsultado(o, av)
            ' Sin técnico no se genera; sin alcance guardado no se imprime ni se elimina.
            CType(Valor(f, "cboTecnico"), ComboBox).SelectedIndex = 0
            Llamar(f, "OnGenerar", Nothing, EventArgs.Empty)
            Llamar(f, "OnImprimir", Nothing, EventArgs.Empty)
            Llamar(f, "OnEliminarAlcance", Nothing, EventArgs.Empty)
            ' Con «Welding completo» no se genera.
            CType(Valor(f, "chkWeldingCompleto"), CheckBox).Checked = True
            Llamar(f, "OnGenerar", Nothing, EventArgs.Empty)
            Assert.Contains("Seleccione un técnico para asignar el alcance.", av.Textos(0))
            Assert.Contains("Debe generar (guardar) el alcance antes de imprimir", av.Textos(1))
            Assert.Contains("Seleccione un alcance guardado para eliminar.", av.Textos(2))
            Assert.Contains("no se puede generar un alcance", av.Textos(3))
            Assert.Equal("0", Escalar("SELECT COUNT(*) FROM DodoM_porcentaje_end_alcance WHERE id_asunto = @p0", o.IdAsunto))
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Reglas_Configuracion_uniones_avisos()
        Dim o = PrepararObra(919381, 2)
        Using av As New Avisos()
            Dim f = AbrirConfigUniones(o, av)
            Dim dgv = CType(Valor(f, "dgv"), DataGridView)
            ' Guardar sin ningún campo marcado; nueva unión sin motivo; renombrar con el mismo nombre;
            ' nueva unión con un código que ya existe en el isométrico.
            Seleccionar(dgv, 0)
            Llamar(f, "OnGuardarSeleccion", Nothing, EventArgs.Empty)
            CType(Valor(f, "tbUnion"), TextBox).Text = "W5"
            CType(Valor(f, "cboMotivoNuevaUnion"), ComboBox).SelectedIndex = 0
            Llamar(f, "OnNuevaUnionAlFinal", Nothing, EventArgs.Empty)
            Dim cod = CStr(dgv.SelectedRows(0).Cells("cod_union").Value)
            av.Acciones("Renombrar unión") = Sub(d) ResponderInputBox(d, cod)
            Llamar(f, "OnRenombrarUnionClick", Nothing, EventArgs.Empty)
            Dim idMot = Id("INSERT INTO DodoM_motivos_genericos_nueva_union (descripcion) VALUES ('J39 avisos') RETURNING id_motivo_nueva_union")
            Llamar(f, "CargarCatalogoMotivoNuevaUnion")
            CType(Valor(f, "cboMotivoNuevaUnion"), ComboBox).SelectedValue = idMot
            CType(Valor(f, "tbUnion"), TextBox).Text = "W2"
            Llamar(f, "OnNuevaUnionAlFinal", Nothing, EventArgs.Empty)
            Assert.Contains("Marque al menos un campo", av.Textos(0))
            Assert.Contains("Seleccione un motivo genérico de nueva unión", av.Textos(1))
            Assert.Contains(av.Textos, Function(t) t.Contains("El nuevo nombre coincide con el actual. Sin cambios."))
            Assert.Contains("¿código ya existente?", av.Textos.Last())
            Assert.Equal("W1,W2", Escalar("SELECT GROUP_CONCAT(cod_union ORDER BY id_union) FROM gstpr_wm_uniones WHERE id_isometrico = @p0", o.IdIso))
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Reglas_Porcentaje_END_sin_END_no_crea_reglas()
        Dim o = PrepararObra(919411, 1)
        Using av As New Avisos()
            Dim f As New Configurar_Porcentaje_End With {._asunto = o.IdAsunto, ._auth_id = Usuario, ._id_cliente = "1",
                ._permisos = New ArrayList From {Configurar_Porcentaje_End.SlugPermisoEditar}}
            av.Conservar(f)
            f.Show()
            Esperar(Function() CType(CType(Valor(f, "_checkedLists"), IDictionary)(4), CheckedListBox).Items.Count > 0)
            Llamar(f, "OnAnadirCombinaciones", Nothing, EventArgs.Empty)
            CType(Valor(f, "dgvReglas"), DataGridView).ClearSelection()
            Llamar(f, "OnModificarPorcentaje", Nothing, EventArgs.Empty)
            Assert.Contains("Seleccione al menos un tipo END.", av.Textos(0))
            Assert.Contains("Seleccione al menos una fila del grid.", av.Textos(1))
            Assert.Equal("2", Escalar("SELECT COUNT(*) FROM dodom_especificacion_porcentaje_end WHERE f_eliminar IS NULL AND id_asunto = @p0", o.IdAsunto))
            f.Close()
        End Using
    End Sub

End Class
