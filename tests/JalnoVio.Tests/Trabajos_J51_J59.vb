Imports System.IO
Imports System.Reflection

''' <summary>
''' Trabajos J51–J59: credenciales y colas LorneRel, robot (sustituto stubs/LorneRelRobot), informes
''' visuales por remesa y NDE Field. Cada prueba crea sus filas (asuntos 95xxxx, empleados 95xxxx).
''' </summary>
Public Class Trabajos_J51_J59

    <Fact>
    Public Sub J51_Credenciales_LorneRel()
        Const emp As Integer = 951001
        Bd.Ejecutar("DELETE FROM DodoM_lornerel_credenciales_usuario WHERE cod_empleado = @p0", emp)
        Dim vistos As New List(Of String)
        Using f As New LorneRel_CredencialesForm(emp.ToString()), dlg As New Dialogos(vistos, DialogResult.OK)
            f.Show()
            Assert.StartsWith("Sin credenciales guardadas", Campo(Of Label)(f, "lblEstado").Text)
            Campo(Of TextBox)(f, "txtUsuario").Text = " tecnico@cliente.example "
            Campo(Of TextBox)(f, "txtPassword").Text = "Clave 951"
            Campo(Of CheckBox)(f, "chkAuto15").Checked = True
            Llamar(f, "GuardarClick", f, EventArgs.Empty)
            Assert.Equal(DialogResult.OK, f.DialogResult)
        End Using
        Assert.Contains("Credenciales LorneRel guardadas.", vistos)
        Dim enc As String = CStr(Bd.Escalar("SELECT ep_password_enc FROM DodoM_lornerel_credenciales_usuario WHERE cod_empleado = @p0", emp))
        Assert.DoesNotContain("Clave", enc)
        Dim cred = LorneRel_Credenciales.Cargar(emp)
        Assert.Equal("tecnico@cliente.example", cred.Username)
        Assert.Equal("Clave 951", cred.PasswordPlano)
        Assert.True(cred.AutoAutorizar15Min)
        ' Al volver a abrir, el formulario muestra lo guardado y que la contraseña se descifra.
        Using f As New LorneRel_CredencialesForm(emp)
            f.Show()
            Assert.Equal("tecnico@cliente.example", Campo(Of TextBox)(f, "txtUsuario").Text)
            Assert.True(Campo(Of CheckBox)(f, "chkAuto15").Checked)
            Assert.EndsWith("password OK", Campo(Of Label)(f, "lblEstado").Text)
        End Using
        ' Con la fila dada de baja, guardar otra vez la vuelve a dejar en uso con lo escrito.
        Bd.Ejecutar("UPDATE DodoM_lornerel_credenciales_usuario SET f_eliminar = NOW() WHERE cod_empleado = @p0", emp)
        LorneRel_Credenciales.Guardar(emp, "nuevo@cliente.example", "Clave 951b", False, True)
        Assert.Equal("nuevo@cliente.example", LorneRel_Credenciales.Cargar(emp)?.Username)
    End Sub

    <Fact>
    Public Sub J52_Encolar_informes_LorneRel()
        Const asunto As Integer = 952001, emp As Integer = 952001
        Dim d = Datos.Nuevo(asunto, emp, 3)
        LorneRel_Credenciales.Guardar(emp, "cola@cliente.example", "Clave 952", False, True)
        ' Último WDUMP: la unión 1 seleccionada sin informe, la 2 con otro informe, la 3 no está.
        Wdump.Importar(asunto, (d.Uniones(0).IdUnion, "MT_Selected_Date", "2026-12-01"),
                               (d.Uniones(1).IdUnion, "MT_Report", "PM-OTRO-77"))
        ' El informe de la 2 es del 14/12/2026: con día mayor que 12, día y mes no se pueden confundir.
        Bd.Ejecutar("UPDATE gstpr_wm_datos_caracteristicas_end_informe SET valor = '2026-12-14' WHERE id_end_informe = @p0 AND id_caracteristica = 91", d.Uniones(1).IdInforme)
        Dim vistos As New List(Of String)
        Dim permisos As New ArrayList From {"acceso_lornerel_sobrescribir_informe"}
        Using f As New LorneRel_ColaSubidaForm(asunto, emp.ToString(), permisos),
              dlg As New Dialogos(vistos, DialogResult.OK, AddressOf EscribirMotivo)
            f.Show() : Application.DoEvents()   ' Load: sincroniza con el WDUMP y carga PENDIENTE
            Assert.Equal("", String.Join("/", vistos))
            Assert.Contains("1 nuevas pendientes · 1 nuevas sin LorneRel · 1 nuevas con nombre distinto", Campo(Of Label)(f, "lblGestionResumen").Text)
            Dim grid = Campo(Of DataGridView)(f, "dgvGestion")
            Assert.Equal(1, grid.Rows.Count)
            ' Autorizar selección; a «¿Lanzar LorneRelRobot ahora?» se contesta No.
            grid.SelectAll()
            dlg.Responder(DialogResult.OK, DialogResult.No)
            Llamar(f, "AutorizarSeleccion", f, EventArgs.Empty)
            Assert.Equal("AUTORIZADO|" & emp, Bd.Escalar("SELECT CONCAT(estado, '|', e_autorizar) FROM DodoM_lornerel_cola_subida WHERE id_asunto = @p0 AND id_union = @p1 AND f_eliminar IS NULL", asunto, d.Uniones(0).IdUnion))
            ' Sobrescribir la de nombre distinto, con motivo; no se lanza el robot.
            Dim dt = CargarCola(f, "NOMBRE_DISTINTO")
            Assert.Equal("PM-OTRO-77", dt.Rows(0)("rep_lornerel"))
            grid.SelectAll()
            dlg.Responder(DialogResult.No)
            ' Con la cultura del programa (scripts/start.sh: es_ES), día antes que mes.
            Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
            Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("es-ES")
            Try
                Llamar(f, "SobrescribirSeleccion", f, EventArgs.Empty)
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = cultura
            End Try
            Assert.Equal("SOBRESCRIBIR", Bd.Escalar("SELECT estado FROM DodoM_lornerel_cola_subida WHERE id_asunto = @p0 AND id_union = @p1 AND f_eliminar IS NULL", asunto, d.Uniones(1).IdUnion))
            Assert.Equal("AUTORIZADA|PM-OTRO-77|PM-952001-2|Informe repetido por el laboratorio|2026-12-14", Bd.Escalar("SELECT CONCAT_WS('|', estado, rep_esperado, rep_nuevo, motivo, DATE(fecha_nueva)) FROM DodoM_lornerel_sobrescritura WHERE id_asunto = @p0", asunto))
            ' Autorización automática cada 15 min: se guarda al marcar.
            Campo(Of CheckBox)(f, "chkAuto15Min").Checked = True
            Assert.True(LorneRel_Credenciales.Cargar(emp).AutoAutorizar15Min)
        End Using
        Assert.Contains(vistos, Function(v) v.StartsWith("Autorizadas: 1 desde PENDIENTE"))
    End Sub

    Private Shared Function EscribirMotivo(f As Form) As Boolean
        If f.GetType().Name <> "LorneRelDlgSobrescritura" Then Return False
        Campo(Of TextBox)(f, "_txtMotivo").Text = "Informe repetido por el laboratorio"
        Campo(Of Button)(f, "_btnAceptar").PerformClick()
        Return True
    End Function

    <Fact>
    Public Sub J53_Lanzar_robot_con_dos_autorizadas()
        Const asunto As Integer = 953001, emp As Integer = 953001
        Dim d = Datos.Nuevo(asunto, emp, 2)
        LorneRel_Credenciales.Guardar(emp, "robot@cliente.example", "Clave 953", False, True)
        For Each u In d.Uniones
            Datos.Encolar(asunto, u, "AUTORIZADO", emp)
        Next
        ' Lo que hace LanzarRobotClick (luego lo enseña en un MessageBox).
        Dim outcome As String = LorneRel_RobotLauncher.LanzarAutorizados(20, False, emp, emp, Nothing, False, asunto, False, False, False)
        Dim snap = LorneRel_ArranqueEstado.Leer()
        Assert.Equal("portal_no_accesible", snap.Resultado)
        Assert.Equal(0, snap.ExitCode)
        Assert.StartsWith("Robot lanzado (PID " & snap.Pid.ToString() & ")", outcome)
        Assert.Contains(snap.Mensaje, outcome)
        Assert.Contains("2 de 2 fila(s) AUTORIZADO", outcome)
        ' La pantalla de la cola enseña las dos filas en ERROR con el resultado del robot.
        Dim vistos As New List(Of String)
        Using f As New LorneRel_ColaSubidaForm(asunto, emp.ToString(), Nothing),
              dlg As New Dialogos(vistos, DialogResult.OK)
            Dim dt = CargarCola(f, "ERROR")
            Assert.Empty(vistos)
            Assert.Equal(2, dt.Rows.Count)
            For Each r As DataRow In dt.Rows
                Assert.Contains("portal LorneRel no es accesible", CStr(r("resultado_subida")))
                Assert.Equal(1, CInt(r("intentos")))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub J54_Encolar_creacion_de_uniones()
        Const asunto As Integer = 954001, emp As Integer = 954001
        Bd.Ejecutar("DELETE FROM DodoM_lornerel_cola_union WHERE id_asunto = @p0", asunto)
        Dim d = Datos.Nuevo(asunto, emp, 1)                         ' unión "1", ya en LorneRel
        Dim u2 = Datos.UnionSoldada(d, "2", emp)                      ' nueva
        Dim u1r1 = Datos.UnionSoldada(d, "1R1", emp)                  ' reparación de la 1, nueva
        Dim u3 = Datos.UnionSoldada(d, "3", emp)                      ' nueva, anulada tras encolarla
        Wdump.Importar(asunto, (d.Uniones(0).IdUnion, "Rework_Code", "RW-A"))
        LorneRel_Credenciales.Guardar(emp, "uniones@cliente.example", "Clave 954", False, True)
        Dim vistos As New List(Of String)
        Dim permisos As New ArrayList From {LorneRel_ColaUnionForm.SlugPermisoAutorizar}
        Using f As New LorneRel_ColaUnionForm(asunto, emp.ToString(), permisos),
              dlg As New Dialogos(vistos, DialogResult.OK)
            f.Show() : Application.DoEvents()
            Llamar(f, "BuscarPendientesClick", f, EventArgs.Empty)
            Assert.Equal("Encoladas 3 · ya en LorneRel 0 · ya estaban en cola 0", vistos.Last())
            Dim grid = Campo(Of DataGridView)(f, "dgv")
            Assert.Equal(3, grid.Rows.Count)
            Bd.Ejecutar("UPDATE gstpr_wm_uniones SET f_anular = NOW() WHERE id_union = @p0", u3)   ' Gestion_Uniones «anular»
            ' Autorizar las tres: la reparación sin Rework Code se queda fuera, la anulada se descarta; se confirma y se lanza el robot.
            grid.SelectAll()
            dlg.Responder(DialogResult.OK, DialogResult.Yes, DialogResult.OK, DialogResult.Yes, DialogResult.OK)
            Llamar(f, "AutorizarClick", f, EventArgs.Empty)
            Assert.Contains(vistos, Function(v) v.Contains("ISO-954001 / 1R1: reparación sin Rework Code"))
            Assert.Contains(vistos, Function(v) v.StartsWith("Autorizadas 1"))
            Assert.Contains(vistos, Function(v) v.StartsWith("Robot lanzado") AndAlso v.Contains("1 de 1 fila(s) AUTORIZADO de DodoM_lornerel_cola_union"))
            ' Rework Code del catálogo del WDUMP a la reparación, y luego se descarta.
            Campo(Of ComboBox)(f, "cboEstado").SelectedItem = "PENDIENTE"
            grid.SelectAll()
            Campo(Of ComboBox)(f, "cboReworkCode").SelectedItem = "RW-A"
            Llamar(f, "AsignarReworkClick", f, EventArgs.Empty)
            grid.SelectAll()
            dlg.Responder(DialogResult.Yes, DialogResult.OK)
            Llamar(f, "DescartarClick", f, EventArgs.Empty)
        End Using
        Assert.Equal("ERROR|1|" & emp, Bd.Escalar("SELECT CONCAT_WS('|', estado, intentos, e_autorizar) FROM DodoM_lornerel_cola_union WHERE id_union = @p0", u2))
        Assert.Contains("portal LorneRel no es accesible", CStr(Bd.Escalar("SELECT resultado FROM DodoM_lornerel_cola_union WHERE id_union = @p0", u2)))
        Assert.Equal("DESCARTADO", Bd.Escalar("SELECT estado FROM DodoM_lornerel_cola_union WHERE id_union = @p0", u3))
        Assert.Equal("DESCARTADO|RW-A|" & d.Uniones(0).IdUnion, Bd.Escalar("SELECT CONCAT_WS('|', estado, rework_code, id_union_original) FROM DodoM_lornerel_cola_union WHERE id_union = @p0", u1r1))
        ' Uniones de cuatro cifras: la 1000 está en el WDUMP nuevo y la 1001 no, así que la 1001 se encola.
        Dim u1000 = Datos.UnionSoldada(d, "1000", emp), u1001 = Datos.UnionSoldada(d, "1001", emp)
        Wdump.Importar(asunto, (d.Uniones(0).IdUnion, "Rework_Code", "RW-A"), (u1000, "Rework_Code", ""))
        Using f As New LorneRel_ColaUnionForm(asunto, emp.ToString(), permisos),
              dlg As New Dialogos(vistos, DialogResult.OK)
            Llamar(f, "BuscarPendientesClick", f, EventArgs.Empty)
        End Using
        Assert.Equal("Encoladas 1 · ya en LorneRel 0 · ya estaban en cola 0", vistos.Last())
        Assert.Equal(1L, CLng(Bd.Escalar("SELECT COUNT(*) FROM DodoM_lornerel_cola_union WHERE id_union = @p0", u1001)))
    End Sub

    <Fact>
    Public Sub J55_Informe_visual_por_remesa()
        Const asunto As Integer = 955001, emp As Integer = 955001
        Bd.Ejecutar("DELETE FROM DodoM_lornerel_cola_weld WHERE id_asunto = @p0", asunto)
        Bd.Ejecutar("UPDATE gstpr_wm_end_remesas SET f_eliminar = NOW() WHERE id_asunto = @p0", asunto)
        Bd.Ejecutar("UPDATE gstpr_wm_end_informes SET f_eliminar = NOW() WHERE id_asunto = @p0", asunto)
        Bd.Ejecutar("INSERT IGNORE INTO asuntos (id_asunto, asunto) VALUES (@p0, 'PM26/955')", asunto)
        Dim d = Datos.Nuevo(asunto, emp, 3, idEnd:=1)              ' Visual requerido en tres uniones soldadas
        For Each u In d.Uniones : Datos.Caracteristicas(u.IdUnion) : Next
        Bd.Ejecutar("UPDATE gstpr_wm_end_requeridos_r_i SET f_eliminar = NOW() WHERE id_end_requerido IN (@p0, @p1, @p2)", d.Uniones(0).IdRequerido, d.Uniones(1).IdRequerido, d.Uniones(2).IdRequerido)
        Dim idRemesa = Datos.Id("INSERT INTO gstpr_wm_end_remesas (cod_end_remesa, id_asunto, f_crear) VALUES ('REM-VT-955', @p0, NOW()) RETURNING id_end_remesa", asunto)
        ' Remesa Visual de taller (características 93 y 94, como al crearla en el marcaje) con fecha de hoy (87).
        PorcentajeEndMarcajeAcciones.InsertarCaracteristicasRemesaMarcaje(New Funciones(asunto.ToString(), emp.ToString(), "0"), idRemesa, Nothing, 1, "S")
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_end_remesa (id_end_remesa, id_caracteristica, id_valor, valor, f_crear) VALUES (@p0, 87, 0, @p1, NOW())", idRemesa, Date.Today.ToString("yyyy-MM-dd"))
        For Each u In d.Uniones
            Bd.Ejecutar("INSERT INTO gstpr_wm_end_requeridos_r_i (id_end_requerido, id_end_remesa, f_crear, e_crear) VALUES (@p0, @p1, NOW(), @p2)", u.IdRequerido, idRemesa, emp)
        Next
        ' La 3 se elimina («Eliminar unión…») después de añadirla a la remesa.
        Bd.Ejecutar("UPDATE gstpr_wm_uniones SET f_eliminar = NOW() WHERE id_union = @p0", d.Uniones(2).IdUnion)
        LorneRel_Credenciales.Guardar(emp, "visual@cliente.example", "Clave 955", False, True)
        InstalarPlantillaVisual()
        Dim carpeta = Path.Combine("C:\Solvirel_dodom\Control_Calidad\Inspeccion_Visual", "PM26_955")
        If Directory.Exists(carpeta) Then Directory.Delete(carpeta, True)
        Dim vistos As New List(Of String)
        Using f As New InformeVisualRemesaForm(asunto, emp.ToString()),
              dlg As New Dialogos(vistos, DialogResult.Yes)
            f.Show() : Application.DoEvents()
            Dim grid = Campo(Of DataGridView)(f, "_dgv")
            Assert.Equal(1, grid.Rows.Count)
            Assert.Equal("Pendiente generar", grid.Rows(0).Cells("estado").Value)
            Assert.Equal(2, CInt(grid.Rows(0).Cells("n_uniones").Value))
            Dim vt = "VT-Report-S-" & (Date.Today.Year Mod 100).ToString("00") & "-001"
            Assert.Equal(vt, grid.Rows(0).Cells("prox_nombre").Value)
            ' Generar: crea el informe VT, vincula y acepta las uniones, Excel + PDF.
            grid.Rows(0).Cells("sel").Value = True
            Llamar(f, "OnGenerarClick", f, EventArgs.Empty)
            Esperar(Function() vistos.Any(Function(v) v.Contains("remesa(s) generadas")))
            Assert.StartsWith("1 de 1 remesa(s) generadas.", vistos.Last())
            ' Las uniones sin fila de estados no cambian de estado, sin error SQL (IN vacío).
            Assert.DoesNotContain(vistos, Function(v) v.StartsWith("Error al consultar"))
            Assert.Equal("Generado JalnoVio", grid.Rows(0).Cells("estado").Value)
            ' Lanzar robot Visual: encola y autoriza las dos uniones en la cola Weld y lanza el robot.
            grid.Rows(0).Cells("sel").Value = True
            dlg.Responder(DialogResult.Yes, DialogResult.OK)
            Llamar(f, "OnLanzarRobotVisualClick", f, EventArgs.Empty)
            Assert.StartsWith("Encolados: 2 · Autorizados: 2 · Ya en cola: 0", vistos.Last())
            Assert.Contains("2 de 2 fila(s) AUTORIZADO de DodoM_lornerel_cola_weld", vistos.Last())
        End Using
        Dim idInf = Datos.Id("SELECT id_end_informe FROM gstpr_wm_end_informes WHERE id_asunto = @p0 AND cod_end_informe = @p1 AND f_eliminar IS NULL", asunto, "VT-Report-S-" & (Date.Today.Year Mod 100).ToString("00") & "-001")
        Assert.Equal(2L, Convert.ToInt64(Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_end_requeridos_r_i WHERE id_end_remesa = @p0 AND id_end_informe = @p1 AND f_eliminar IS NULL", idRemesa, idInf)))
        Assert.Equal("ERROR,ERROR", Bd.Escalar("SELECT GROUP_CONCAT(estado) FROM DodoM_lornerel_cola_weld WHERE id_asunto = @p0 AND id_informe = @p1", asunto, idInf))
        Assert.True(Directory.GetFiles(carpeta, "VT-Report-S-*-001_*.pdf").Any())
        Using fs = File.OpenRead(Directory.GetFiles(carpeta, "VT-Report-S-*-001_*.xlsx").Single())
            ' Fecha del informe (J10) con formato de fecha de la plantilla, no un número.
            Dim celda = New NPOI.XSSF.UserModel.XSSFWorkbook(fs).GetSheet("UNA SOLO HOJA").GetRow(9).GetCell(9)
            Assert.True(NPOI.SS.UserModel.DateUtil.IsCellDateFormatted(celda))
            Assert.Equal(Date.Today, CDate(celda.DateCellValue))
        End Using
    End Sub

    ''' <summary>
    ''' La plantilla SELRIRA-VT-S-26-001.xlsx del repositorio (docs/plantillas) en docs\plantillas junto
    ''' al ejecutable, donde la busca InformeVisualRemesaForm.ResolverRutaPlantilla.
    ''' </summary>
    Private Shared Sub InstalarPlantillaVisual()
        Dim exeDir = Path.GetDirectoryName(GetType(InformeVisualRemesaForm).Assembly.Location)
        Dim destino = Path.Combine(exeDir, "docs", "plantillas", "SELRIRA-VT-S-26-001.xlsx")
        Dim dir = New DirectoryInfo(exeDir).Parent
        Do Until dir Is Nothing OrElse File.Exists(Path.Combine(dir.FullName, "docs", "plantillas", "SELRIRA-VT-S-26-001.xlsx"))
            dir = dir.Parent
        Loop
        Directory.CreateDirectory(Path.GetDirectoryName(destino))
        File.Copy(Path.Combine(dir.FullName, "docs", "plantillas", "SELRIRA-VT-S-26-001.xlsx"), destino, True)
    End Sub

    ''' <summary>Deja correr la interfaz (los Async Sub de los botones) hasta que se cumple la condición.</summary>
    Private Shared Sub Esperar(condicion As Func(Of Boolean), Optional segundos As Integer = 60)
        Dim limite = Date.Now.AddSeconds(segundos)
        Do Until condicion()
            If Date.Now > limite Then Throw New TimeoutException("La acción no terminó en " & segundos & " s.")
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    <Fact>
    Public Sub J56_NDE_Field_importar_y_calcular_el_dia()
        Dim nde = NdeField.Nuevo(956001)
        ' La 4, en la remesa con su informe anulado (la RI sigue viva), y la 5, en la remesa y pasada de taller a campo con su
        ' fila de características de taller aún viva; las dos con MT designado en el WDUMP.
        Dim u4 = Datos.UnionSoldada(nde.D, "4", NdeField.Emp), u5 = Datos.UnionSoldada(nde.D, "5", NdeField.Emp)
        Bd.Ejecutar("UPDATE gstpr_wm_datos_caracteristicas_union_generales SET zona_trabajo = @p0 WHERE id_union = @p1", Datos.Id("INSERT INTO gstpr_wm_ubicacion (cod_ubicacion, tipo_ubicacion) VALUES ('S', 'Taller') RETURNING id_ubicacion"), u5)
        Datos.Caracteristicas(u5)
        Dim inf4 = Datos.Id("INSERT INTO gstpr_wm_end_informes (cod_end_informe, id_asunto, f_crear, f_eliminar) VALUES ('PM-956001-4', @p0, NOW(), NOW()) RETURNING id_end_informe", nde.IdAsunto)
        For Each u In {u4, u5}
            Dim rq = Datos.Id("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, f_crear) VALUES (@p0, 6, NOW()) RETURNING id_end_requerido", u)
            Bd.Ejecutar("INSERT INTO gstpr_wm_end_requeridos_r_i (id_end_requerido, id_end_remesa, id_end_informe, f_crear) VALUES (@p0, @p1, @p2, NOW())", rq, nde.IdRemesa, If(u = u4, CObj(inf4), DBNull.Value))
        Next
        Wdump.Importar(nde.IdAsunto, (nde.D.Uniones(0).IdUnion, "MT_Selected_Date", "2026-12-01"), (nde.D.Uniones(1).IdUnion, "MT_Selected_Date", "2026-12-01"), (nde.D.Uniones(2).IdUnion, "MT_Selected_Date", "2026-12-01"),
                       (nde.D.Uniones(2).IdUnion, "MT_Report", nde.D.Uniones(2).CodInforme), (u4, "MT_Selected_Date", "2026-12-01"), (u5, "MT_Selected_Date", "2026-12-01"))
        Dim vistos As New List(Of String)
        Using f As New NdeFieldForm(nde.IdAsunto, NdeField.Emp.ToString()),
              dlg As New Dialogos(vistos, DialogResult.OK)
            ' Lo que hace OnImportar tras elegir el fichero y confirmar hoja, ámbito y fecha.
            Dim r = NdeFieldFichero.Leer(nde.Ruta, nde.IdAsunto)
            Assert.True(r.Ok, r.Error_)
            Assert.Equal("C", r.Fichero.Ambito)
            Assert.Equal(Date.Today, r.Fichero.FechaDatos)
            Dim ya, sustituye As Boolean
            nde.IdFichero = NdeFieldConsultas.GuardarFichero(r.Fichero, File.ReadAllBytes(nde.Ruta), NdeField.Emp, ya, sustituye)
            Assert.True(nde.IdFichero > 0)
            f.Show() : Application.DoEvents()        ' toma el fichero de campo de hoy
            Llamar(f, "OnCalcular", f, EventArgs.Empty)
            Assert.Empty(vistos)
            Dim dt = DirectCast(Campo(Of DataGridView)(f, "grid").DataSource, DataTable)
            Dim mt = dt.Select("cod_nde = 'MT'")(0)
            ' MT: 5 por ensayar según LorneRel; tres uniones sin informe vivo en Dodo (la 4 con el suyo anulado), otra con informe que LorneRel no tiene.
            Assert.Equal("3|1|1", String.Join("|", mt("pending_report"), mt("pending_lornerel"), mt("pending")))
            Assert.Equal("0|0|0", String.Join("|", dt.Select("cod_nde = 'RT'")(0)("pending_report"), dt.Select("cod_nde = 'RT'")(0)("pending_lornerel"), dt.Select("cod_nde = 'RT'")(0)("pending")))
            Dim desglose = NdeFieldConsultas.CargarDesglose(nde.IdAsunto, Date.Today, "C", "MT", "")
            Assert.Equal("LORNEREL:1|REPORT:2|REPORT:4|REPORT:5", String.Join("|", desglose.AsEnumerable().Select(Function(x) x("Columna") & ":" & x("Union_"))))
            ' Taller: la 5 ya es de campo (su fila de características más nueva). «Todos» calcula con una fila por requerido.
            Dim aviso As String = ""
            Assert.True(NdeFieldConsultas.CalcularDia(nde.IdAsunto, Date.Today, nde.IdFichero, "T", NdeField.Emp, aviso))
            Assert.Equal(0, NdeFieldConsultas.CargarDesglose(nde.IdAsunto, Date.Today, "T", "MT", "").Rows.Count)
            Assert.True(NdeFieldConsultas.CalcularDia(nde.IdAsunto, Date.Today, nde.IdFichero, "*", NdeField.Emp, aviso))
            ' Un fichero con una fila que no se puede guardar (observación de más de 255 caracteres) no deja cabecera:
            ' una reimportación no reutiliza una cabecera con las filas a medias.
            Dim largo As New NdeFieldConsultas.FicheroNde With {.IdAsunto = nde.IdAsunto, .FechaDatos = Date.Today.AddDays(-1), .HashFichero = "J56-largo-" & Guid.NewGuid().ToString("N")}
            largo.Filas.Add(New NdeFieldConsultas.FilaEp With {.CodNde = "MT", .Orden = 1, .Remarks = New String("x"c, 300)})
            Assert.ThrowsAny(Of Exception)(Sub() NdeFieldConsultas.GuardarFichero(largo, Nothing, NdeField.Emp, ya, sustituye))
            Assert.Equal(0L, Convert.ToInt64(Bd.Escalar("SELECT COUNT(*) FROM DodoM_nde_field_fichero WHERE hash_fichero = @p0", largo.HashFichero)))
        End Using
    End Sub

    <Fact>
    Public Sub J57_NDE_Field_Excel_cliente_e_historico()
        Dim nde = NdeField.Nuevo(957001)
        ' La 4, socket weld, con RT en la remesa de laboratorio de hoy, sin informe y designada en el WDUMP.
        Dim u4 = Datos.UnionSoldada(nde.D, "4", NdeField.Emp)
        Bd.Ejecutar("UPDATE gstpr_wm_datos_caracteristicas_union_generales SET tipo_union = @p0 WHERE id_union = @p1", Datos.Id("INSERT INTO gstpr_iso_tipo_union (tipo_union) VALUES ('SW') RETURNING id_tipo_union"), u4)
        Dim rq4 = Datos.Id("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, f_crear) VALUES (@p0, 3, NOW()) RETURNING id_end_requerido", u4)
        Bd.Ejecutar("INSERT INTO gstpr_wm_end_requeridos_r_i (id_end_requerido, id_end_remesa, f_crear) VALUES (@p0, @p1, NOW())", rq4, nde.IdRemesa)
        Wdump.Importar(nde.IdAsunto, (nde.D.Uniones(0).IdUnion, "MT_Selected_Date", "2026-12-01"), (nde.D.Uniones(1).IdUnion, "MT_Selected_Date", "2026-12-01"), (nde.D.Uniones(2).IdUnion, "MT_Selected_Date", "2026-12-01"),
                       (nde.D.Uniones(2).IdUnion, "MT_Report", nde.D.Uniones(2).CodInforme), (u4, "RT_Selected_Date", "2026-12-01"))
        nde.ImportarYCalcular()
        ' OnExcel: el fichero de LorneRel guardado, con las columnas SELRIRA del día.
        Dim ruta = Path.Combine(Path.GetTempPath(), "NDEWorkFront_SELRIRA_FIELD_" & Date.Today.ToString("yyyyMMdd") & ".xls")
        Dim aviso As String = ""
        Assert.True(NdeFieldFichero.Generar(NdeFieldConsultas.CargarContenido(nde.IdFichero), ruta,
                                            NdeFieldConsultas.CargarValoresSelrira(nde.IdAsunto, Date.Today, "C"), "C", aviso), aviso)
        Dim sh = LeerXls(ruta).GetSheetAt(0)
        Assert.Equal("NDE PENDING REPORT|NDE PENDING LORNEREL|NDE PENDING ACCESS|NDE PENDING", String.Join("|", Enumerable.Range(9, 4).Select(Function(c) sh.GetRow(4).GetCell(c).StringCellValue)))
        Assert.Equal("MT 1 1  3", sh.GetRow(5).GetCell(0).StringCellValue & " " & String.Join(" ", Enumerable.Range(9, 4).Select(Function(c) sh.GetRow(5).GetCell(c).ToString())))
        ' OnHistorico: resumen por semanas desde la primera remesa de laboratorio.
        Dim rutaH = Path.Combine(Path.GetTempPath(), "ResumenNDE_Historico_FIELD_" & Date.Today.ToString("yyyyMMdd") & ".xls")
        Assert.True(NdeFieldHistoricoFichero.Generar(nde.IdAsunto, "C", rutaH, aviso), aviso)
        Dim wbH = LeerXls(rutaH)
        Dim res = wbH.GetSheet("Resumen")
        Assert.Equal("MT", res.GetRow(2).GetCell(3).StringCellValue)
        ' Semana de la remesa: 1 unión remesada, 0 informes de laboratorio, 1 report pendiente (el del diario).
        Assert.Equal("1 0 1", String.Join(" ", Enumerable.Range(3, 3).Select(Function(c) res.GetRow(4).GetCell(c).ToString())))
        ' El RT de la 4 (socket weld): su remesa y su report pendiente bajo el mismo tipo.
        Assert.Equal("RT|TOTAL", res.GetRow(2).GetCell(6).StringCellValue & "|" & res.GetRow(2).GetCell(9).StringCellValue)
        Assert.Equal("1 0 1", String.Join(" ", Enumerable.Range(6, 3).Select(Function(c) res.GetRow(4).GetCell(c).ToString())))
    End Sub

    Private Shared Function LeerXls(ruta As String) As NPOI.HSSF.UserModel.HSSFWorkbook
        Using fs = File.OpenRead(ruta)
            Return New NPOI.HSSF.UserModel.HSSFWorkbook(fs)
        End Using
    End Function

    <Fact>
    Public Sub J58_NDE_Field_laboratorios_y_Outstanding()
        Dim nde = NdeField.Nuevo(958001)
        Dim idLab = Datos.Id("INSERT INTO gstpr_calidad_laboratorios (laboratorio, abreviatura) VALUES ('Laboratorio 958', 'LAB958') RETURNING id_laboratorio")
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_end_remesa (id_end_remesa, id_caracteristica, id_valor, valor, f_crear) VALUES (@p0, 86, @p1, 'Laboratorio 958', NOW())", nde.IdRemesa, idLab)
        Dim vistos As New List(Of String)
        ' Pendiente de laboratorios: pivote de campo laboratorio × técnica, sus remesas y sus uniones.
        Using f As New NdeFieldLaboratoriosForm(nde.IdAsunto),
              dlg As New Dialogos(vistos, DialogResult.OK)
            f.Show()
            Esperar(Function() Campo(Of Label)(f, "lbEstado").Text.Contains("sin informe"))
            Assert.StartsWith("  Taller 0 uniones · campo 1 uniones sin informe.", Campo(Of Label)(f, "lbEstado").Text)
            Dim pivote = Campo(Of DataGridView)(f, "gridLabCampo")
            Assert.Equal("LAB958 1 1", String.Join(" ", pivote.Rows(0).Cells("Laboratorio").Value, pivote.Rows(0).Cells("PM_remesas_pte").Value, pivote.Rows(0).Cells("PM_uniones_pte").Value))
            pivote.CurrentCell = pivote.Rows(0).Cells("PM_uniones_pte")
            Dim remesas = Campo(Of DataGridView)(f, "gridRemesas")
            Assert.Equal(1, remesas.Rows.Count)
            remesas.CurrentCell = remesas.Rows(0).Cells("Remesa")
            Assert.Equal("  REM-MT-958001: 1 ensayos, 1 sin informe", Campo(Of Label)(f, "lbUniones").Text)
            Dim union = Campo(Of DataGridView)(f, "gridUniones").Rows(0)
            Assert.Equal("BW prueba 2 40", String.Join(" ", union.Cells("Tipo_union").Value, union.Cells("Diametro").Value, union.Cells("Schedule_").Value))
            Assert.Empty(vistos)
        End Using
        ' «Excel del laboratorio»: una hoja por remesa con informes pendientes.
        Dim pendientes = NdeFieldLaboratoriosConsultas.CargarRemesasPendientes(nde.IdAsunto, idLab, 0, "", "", Nothing)
        Dim hojas = pendientes.AsEnumerable().Select(Function(r) New NdeFieldLaboratoriosLibroRemesas.RemesaHoja With {.IdRemesa = CInt(r("id_end_remesa")), .Cod = CStr(r("Remesa"))}).ToList()
        Dim ruta = Path.Combine(Path.GetTempPath(), "InformesPendientes_LAB958_" & Date.Today.ToString("yyyyMMdd") & ".xlsx")
        Dim aviso As String = ""
        Assert.True(NdeFieldLaboratoriosLibroRemesas.Generar(nde.IdAsunto, hojas, ruta, aviso), aviso)
        Using fs = File.OpenRead(ruta)
            Dim hoja = New NPOI.XSSF.UserModel.XSSFWorkbook(fs).GetSheetAt(0)
            Assert.Equal("REM-MT-958001", hoja.SheetName)
            Assert.Equal("BW prueba 2 40", String.Join(" ", Enumerable.Range(2, 3).Select(Function(c) hoja.GetRow(3).GetCell(c).StringCellValue)))
        End Using
        ' La 4, en la remesa con su informe anulado (la RI sigue viva).
        Dim rq4 = Datos.Id("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, f_crear) VALUES (@p0, 6, NOW()) RETURNING id_end_requerido", Datos.UnionSoldada(nde.D, "4", NdeField.Emp))
        Dim inf4 = Datos.Id("INSERT INTO gstpr_wm_end_informes (cod_end_informe, id_asunto, f_crear, f_eliminar) VALUES ('PM-958001-4', @p0, NOW(), NOW()) RETURNING id_end_informe", nde.IdAsunto)
        Bd.Ejecutar("INSERT INTO gstpr_wm_end_requeridos_r_i (id_end_requerido, id_end_remesa, id_end_informe, f_crear) VALUES (@p0, @p1, @p2, NOW())", rq4, nde.IdRemesa, inf4)
        ' Outstanding NDE del cliente: reclama la 1 (con informe), la 2 (en remesa), la 4 (en remesa, su informe anulado)
        ' y una 99 que no existe; la 3 no la reclama y es nuestra con informe, así que no sale.
        Dim rutaOut = Path.Combine(Path.GetTempPath(), "Outstanding_958001.xls")
        NdeField.EscribirOutstanding(rutaOut, "ISO-958001", {"1", "2", "4", "99"})
        Using f As New NdeFieldOutstandingForm(nde.IdAsunto),
              dlg As New Dialogos(vistos, DialogResult.OK)
            f.Show()
            CampoAsignar(f, "_ruta", rutaOut)
            Llamar(f, "Comparar")
            Esperar(Function() Campo(Of Label)(f, "lbEstado").Text.Contains("del cliente"))
            Dim dt = Campo(Of DataTable)(f, "_dt")
            Assert.Equal("1:CON INFORME::NO|2:EN REMESA::SI|4:EN REMESA::SI|99:SIN REQUERIDO:NO ESTA EN WM:NO",
                         String.Join("|", dt.AsEnumerable().Select(Function(r) r("Weld No.") & ":" & r("ND Estado") & ":" & r("ND Motivo") & ":" & r("Coincide"))))
            Assert.Empty(vistos)
        End Using
        ' Una fila de título en blanco, con formato pero sin celdas, encima de la cabecera no impide leer el fichero.
        Dim libroOut As NPOI.HSSF.UserModel.HSSFWorkbook
        Using fs = File.OpenRead(rutaOut) : libroOut = New NPOI.HSSF.UserModel.HSSFWorkbook(fs) : End Using
        libroOut.GetSheetAt(0).CreateRow(1).Height = 600
        Using fs = File.Create(rutaOut) : libroOut.Write(fs) : End Using
        Assert.Equal(4, NdeFieldOutstandingFichero.Leer(rutaOut).Filas.Count)
    End Sub

    <Fact>
    Public Sub J59_NDE_Field_auditorias()
        Dim nde = NdeField.Nuevo(959001)
        nde.ImportarYCalcular()
        Dim vistos As New List(Of String)
        Using f As New NdeFieldForm(nde.IdAsunto, NdeField.Emp.ToString()),
              dlg As New Dialogos(vistos, DialogResult.OK)
            f.Show() : Application.DoEvents()
            ' Auditoría Dodo: requeridos vivos por tipo NDE frente al fichero del día.
            Llamar(f, "OnAuditarDodo", f, EventArgs.Empty)
            Dim dodo = TablaAbierta("Auditoría contra Dodo")
            Dim mt = dodo.Select("Tipo = 'MT'")(0)
            Assert.Equal("3 1 2 5 1 1", String.Join(" ", mt("Uniones_con_requerido"), mt("En_remesa"), mt("Con_informe"), mt("EP_to_test"), mt("Pending_report"), mt("Pending_lornerel")))
            ' Auditoría WDUMP: uniones con informe en el último WDUMP frente a lo ensayado según LorneRel.
            Llamar(f, "OnAuditarWdump", f, EventArgs.Empty)
            Dim wd = TablaAbierta("Auditoría contra el WDUMP")
            Dim mtW = wd.Select("Tipo = 'MT'")(0)
            Assert.Equal("1 7 -6", String.Join(" ", mtW("WDUMP_con_report"), mtW("EP_tested"), mtW("Dif_report_vs_tested")))
            Assert.Empty(vistos)
        End Using
    End Sub

    ''' <summary>La tabla de la ventana de resultados (MostrarTabla) cuyo título empieza así; la cierra.</summary>
    Private Shared Function TablaAbierta(titulo As String) As DataTable
        Dim f = Application.OpenForms.Cast(Of Form)().Last(Function(x) x.Text.StartsWith(titulo))
        Dim dt = DirectCast(f.Controls.OfType(Of DataGridView)().First().DataSource, DataTable)
        f.Close()
        Return dt
    End Function

#Region "Reglas y casos de error en los que se apoyan los trabajos"

    <Fact>
    Public Sub Reglas_credenciales_y_lanzamiento_sin_credenciales()
        Const emp As Integer = 951002
        Bd.Ejecutar("DELETE FROM DodoM_lornerel_credenciales_usuario WHERE cod_empleado = @p0", emp)
        Dim vistos As New List(Of String)
        Using dlg As New Dialogos(vistos, DialogResult.OK)
            Using f As New LorneRel_CredencialesForm(emp.ToString())
                f.Show()
                Llamar(f, "GuardarClick", f, EventArgs.Empty)                     ' sin usuario
                Assert.EndsWith("Usuario LorneRel obligatorio", vistos.Last())
                Campo(Of TextBox)(f, "txtUsuario").Text = "primero@cliente.example"
                Llamar(f, "GuardarClick", f, EventArgs.Empty)                     ' primera vez sin contraseña
                Assert.EndsWith("Indique la contraseña LorneRel (primera vez o para cambiarla).", vistos.Last())
                Campo(Of TextBox)(f, "txtPassword").Text = "Primera 1"
                Llamar(f, "GuardarClick", f, EventArgs.Empty)
            End Using
            Dim enc = Bd.Escalar("SELECT ep_password_enc FROM DodoM_lornerel_credenciales_usuario WHERE cod_empleado = @p0", emp)
            ' Contraseña en blanco: se cambia el usuario y se desactivan, y la contraseña cifrada se queda.
            Using f As New LorneRel_CredencialesForm(emp.ToString())
                f.Show()
                Campo(Of TextBox)(f, "txtUsuario").Text = "otro@cliente.example"
                Campo(Of CheckBox)(f, "chkActivo").Checked = False
                Llamar(f, "GuardarClick", f, EventArgs.Empty)
            End Using
            Assert.Equal(enc, Bd.Escalar("SELECT ep_password_enc FROM DodoM_lornerel_credenciales_usuario WHERE cod_empleado = @p0", emp))
            Dim cred = LorneRel_Credenciales.Cargar(emp)
            Assert.Equal("otro@cliente.example|Primera 1|False", cred.Username & "|" & cred.PasswordPlano & "|" & cred.Activo)
            ' Con las credenciales inactivas el robot no se lanza.
            Assert.StartsWith("No se lanzó el robot: sin credenciales LorneRel activas para empleado 951002",
                              LorneRel_RobotLauncher.LanzarAutorizados(20, False, emp, emp, Nothing, False, 951002, False, False, False))
            Using f As New LorneRel_CredencialesForm("sin id")
                Llamar(f, "GuardarClick", f, EventArgs.Empty)
            End Using
            Assert.Equal("Sin empleado autenticado.", vistos.Last())
        End Using
    End Sub

    <Fact>
    Public Sub Reglas_robot_sin_autorizadas_END100_y_modos()
        Const asunto As Integer = 953002, emp As Integer = 953002
        Bd.Ejecutar("DELETE FROM DodoM_lornerel_cola_subida WHERE id_asunto = @p0", asunto)
        LorneRel_Credenciales.Guardar(emp, "robot2@cliente.example", "Clave 9532", False, True)
        Dim sinCola = LorneRel_RobotLauncher.LanzarAutorizados(20, False, emp, emp, Nothing, False, asunto, False, False, False)
        Assert.Contains("terminó al instante (exit 6)", sinCola)
        Assert.Contains("0 filas AUTORIZADO en DodoM_lornerel_cola_subida para el asunto 953002", sinCola)
        Assert.Contains("0 AUTORIZADOS en la BD del entorno del robot", sinCola)
        Dim end100 = LorneRel_RobotLauncher.LanzarAutorizados(20, False, emp, emp, Nothing, False, 0, True, False, False)
        Assert.Contains("(exit 1)", end100)
        Assert.Contains("La rutina END100 / NDE100 falló o no completó.", end100)
        Assert.Equal("No se pueden combinar --solo-nde100, --canal weld y --canal union.",
                     LorneRel_RobotLauncher.LanzarAutorizados(20, False, emp, emp, Nothing, False, asunto, True, False, True))
    End Sub

    <Fact>
    Public Sub Reglas_cola_subida_sin_WDUMP_cierre_baja_y_quitar_autorizacion()
        Const asunto As Integer = 952002, emp As Integer = 952002
        Dim d = Datos.Nuevo(asunto, emp, 3)
        Dim res = LorneRelColaSincronizacion.Sincronizar(asunto, emp)
        Assert.Equal("Cola actualizada con el WDUMP (sin WDUMP importado): 3 nuevas sin LorneRel.", res.Texto())
        ' WDUMP: la 1 ya con su informe, la 2 designada; la 3 pierde su informe en Dodo.
        Dim idF = Wdump.Importar(asunto, (d.Uniones(0).IdUnion, "MT_Report", d.Uniones(0).CodInforme), (d.Uniones(1).IdUnion, "MT_Selected_Date", "2026-12-01"))
        Bd.Ejecutar("UPDATE gstpr_wm_end_requeridos_r_i SET f_eliminar = NOW() WHERE id_end_requerido = @p0", d.Uniones(2).IdRequerido)
        res = LorneRelColaSincronizacion.Sincronizar(asunto, emp)
        Assert.Equal("Cola actualizada con el WDUMP (fichero " & idF & "): 1 ya en LorneRel → pendientes · 1 cerradas por WDUMP · 1 dadas de baja.", res.Texto())
        Assert.Equal("SUBIDO|Ya registrado en LorneRel segun WDUMP (fichero " & idF & ")", Bd.Escalar("SELECT CONCAT(estado, '|', resultado_subida) FROM DodoM_lornerel_cola_subida WHERE id_union = @p0 AND f_eliminar IS NULL", d.Uniones(0).IdUnion))
        Assert.Equal(emp.ToString(), Bd.Escalar("SELECT e_eliminar FROM DodoM_lornerel_cola_subida WHERE id_union = @p0", d.Uniones(2).IdUnion))
        Dim vistos As New List(Of String)
        Using f As New LorneRel_ColaSubidaForm(asunto, emp.ToString(), Nothing),
              dlg As New Dialogos(vistos, DialogResult.OK)
            f.Show() : Application.DoEvents()
            Dim grid = Campo(Of DataGridView)(f, "dgvGestion")
            grid.ClearSelection()
            Llamar(f, "AutorizarSeleccion", f, EventArgs.Empty)                   ' nada seleccionado
            Assert.Equal("Seleccione filas en estado PENDIENTE (o ERROR para reintento).", vistos.Last())
            grid.SelectAll()
            dlg.Responder(DialogResult.OK, DialogResult.No)
            Llamar(f, "AutorizarSeleccion", f, EventArgs.Empty)
            CargarCola(f, "AUTORIZADO")
            grid.SelectAll()
            Llamar(f, "QuitarAutorizacionSeleccion", f, EventArgs.Empty)
            Assert.Equal("Autorización retirada a 1 fila(s).", vistos.Last())
        End Using
        Assert.Equal("PENDIENTE|", Bd.Escalar("SELECT CONCAT(estado, '|', IFNULL(e_autorizar, '')) FROM DodoM_lornerel_cola_subida WHERE id_union = @p0 AND f_eliminar IS NULL", d.Uniones(1).IdUnion))
    End Sub

    <Fact>
    Public Sub Reglas_cola_uniones_sin_WDUMP_y_ya_creada_en_LorneRel()
        Const asunto As Integer = 954002, emp As Integer = 954002
        Bd.Ejecutar("DELETE FROM DodoM_lornerel_cola_union WHERE id_asunto = @p0", asunto)
        Dim d = Datos.Nuevo(asunto, emp, 0)
        Dim u1 = Datos.UnionSoldada(d, "1", emp), u2 = Datos.UnionSoldada(d, "2", emp)
        Dim vistos As New List(Of String)
        Dim permisos As New ArrayList From {LorneRel_ColaUnionForm.SlugPermisoAutorizar}
        Using f As New LorneRel_ColaUnionForm(asunto, emp.ToString(), permisos),
              dlg As New Dialogos(vistos, DialogResult.OK)
            f.Show() : Application.DoEvents()
            Llamar(f, "BuscarPendientesClick", f, EventArgs.Empty)
            Assert.StartsWith("El asunto no tiene ningún WDUMP importado", vistos.Last())
            Wdump.Importar(asunto)
            Llamar(f, "BuscarPendientesClick", f, EventArgs.Empty)
            Assert.Equal("Encoladas 2 · ya en LorneRel 0 · ya estaban en cola 0", vistos.Last())
            ' Antes de autorizar llega otro WDUMP que ya trae la 1: se descarta en vez de crearla otra vez.
            Dim idF = Wdump.Importar(asunto, (u1, "MT_Selected_Date", "2026-12-01"))
            Campo(Of DataGridView)(f, "dgv").SelectAll()
            dlg.Responder(DialogResult.Yes, DialogResult.OK, DialogResult.No)
            Llamar(f, "AutorizarClick", f, EventArgs.Empty)
            Assert.Contains(vistos, Function(v) v = "Autorizadas 1 · descartadas por estar ya en LorneRel 1")
            Assert.Equal("DESCARTADO|Ya existe en LorneRel segun el WDUMP " & idF & "; no se crea", Bd.Escalar("SELECT CONCAT(estado, '|', resultado) FROM DodoM_lornerel_cola_union WHERE id_union = @p0", u1))
            ' La descartada no vuelve a encolarse.
            Llamar(f, "BuscarPendientesClick", f, EventArgs.Empty)
            Assert.Equal("Encoladas 0 · ya en LorneRel 0 · ya estaban en cola 0", vistos.Last())
        End Using
        Assert.Equal("AUTORIZADO", Bd.Escalar("SELECT estado FROM DodoM_lornerel_cola_union WHERE id_union = @p0", u2))
    End Sub

    <Fact>
    Public Sub Reglas_informe_visual_estados_numeracion_y_seleccion()
        Const asunto As Integer = 955002, emp As Integer = 955002
        Bd.Ejecutar("UPDATE gstpr_wm_end_remesas SET f_eliminar = NOW() WHERE id_asunto = @p0", asunto)
        Bd.Ejecutar("UPDATE gstpr_wm_end_informes SET f_eliminar = NOW() WHERE id_asunto = @p0", asunto)
        Dim d = Datos.Nuevo(asunto, emp, 1, idEnd:=1)
        Dim yy = (Date.Today.Year Mod 100).ToString("00")
        ' Ya hay un VT-Report de campo 004 en el asunto, y la remesa tiene un informe genérico de producción.
        Bd.Ejecutar("INSERT INTO gstpr_wm_end_informes (cod_end_informe, id_asunto, f_crear) VALUES (@p0, @p1, NOW())", "VT-Report-" & yy & "-004", asunto)
        Bd.Ejecutar("UPDATE gstpr_wm_end_informes SET cod_end_informe = 'Generico_955002' WHERE id_end_informe = @p0", d.Uniones(0).IdInforme)
        Dim idRemesa = Datos.Id("INSERT INTO gstpr_wm_end_remesas (cod_end_remesa, id_asunto, f_crear) VALUES ('REM-VT-9552', @p0, NOW()) RETURNING id_end_remesa", asunto)
        PorcentajeEndMarcajeAcciones.InsertarCaracteristicasRemesaMarcaje(New Funciones(asunto.ToString(), emp.ToString(), "0"), idRemesa, Nothing, 1, "S")
        Bd.Ejecutar("UPDATE gstpr_wm_end_requeridos_r_i SET id_end_remesa = @p0 WHERE id_end_requerido = @p1", idRemesa, d.Uniones(0).IdRequerido)
        Dim vistos As New List(Of String)
        Using f As New InformeVisualRemesaForm(asunto, emp.ToString()),
              dlg As New Dialogos(vistos, DialogResult.OK)
            f.Show() : Application.DoEvents()
            Dim fila = Campo(Of DataGridView)(f, "_dgv").Rows(0)
            Assert.Equal("Generico produccion|VT-Report-S-" & yy & "-005", fila.Cells("estado").Value & "|" & fila.Cells("prox_nombre").Value)
            Llamar(f, "OnGenerarClick", f, EventArgs.Empty)                       ' nada marcado
            Assert.Equal("Marque al menos una remesa Pendiente o Generico.", vistos.Last())
            fila.Cells("sel").Value = True
            Llamar(f, "OnLanzarRobotVisualClick", f, EventArgs.Empty)             ' aún sin informe VT
            Assert.Equal("Marque al menos una remesa en estado Generado JalnoVio (con informe VT creado).", vistos.Last())
        End Using
    End Sub

    <Fact>
    Public Sub Reglas_NDE_Field_reimportar_sustituir_sin_WDUMP_y_sin_fichero()
        Dim nde = NdeField.Nuevo(956002)
        nde.ImportarYCalcular()
        Dim r = NdeFieldFichero.Leer(nde.Ruta, nde.IdAsunto)
        Dim ya, sustituye As Boolean
        Assert.Equal(nde.IdFichero, NdeFieldConsultas.GuardarFichero(r.Fichero, File.ReadAllBytes(nde.Ruta), NdeField.Emp, ya, sustituye))
        Assert.True(ya)
        ' Otra descarga del mismo día y ámbito: la anterior queda de baja y su cálculo se borra.
        NdeField.EscribirFicheroLorneRel(nde.Ruta, {("MT", 12, 4, 8)})
        r = NdeFieldFichero.Leer(nde.Ruta, nde.IdAsunto)
        Dim idNuevo = NdeFieldConsultas.GuardarFichero(r.Fichero, File.ReadAllBytes(nde.Ruta), NdeField.Emp, ya, sustituye)
        Assert.True(sustituye)
        Assert.NotNull(Bd.Escalar("SELECT f_eliminar FROM DodoM_nde_field_fichero WHERE id_fichero_nde = @p0", nde.IdFichero))
        Assert.Empty(NdeFieldConsultas.CargarValoresSelrira(nde.IdAsunto, Date.Today, "C"))
        ' Sin WDUMP no se sabe qué espera LorneRel: las columnas SELRIRA salen a cero.
        Bd.Ejecutar("DELETE FROM dodoM_import_ficheros WHERE id_asunto = @p0", nde.IdAsunto)
        Dim aviso As String = ""
        Assert.True(NdeFieldConsultas.CalcularDia(nde.IdAsunto, Date.Today, idNuevo, "C", NdeField.Emp, aviso))
        Assert.StartsWith("No hay ningún WDUMP importado", aviso)
        Dim mt = NdeFieldConsultas.CargarValoresSelrira(nde.IdAsunto, Date.Today, "C")("MT")
        Assert.Equal("0 0 4", mt(0) & " " & mt(1) & " " & mt(3))
        ' Un Excel sin la cabecera del listado no se importa.
        Dim otro = Path.Combine(Path.GetTempPath(), "no_es_nde.xls")
        Dim wb As New NPOI.HSSF.UserModel.HSSFWorkbook()
        wb.CreateSheet("Hoja1").CreateRow(0).CreateCell(0).SetCellValue("Otra cosa")
        Using fs = File.Create(otro) : wb.Write(fs) : End Using
        Assert.StartsWith("Ninguna hoja del fichero tiene la cabecera del listado", NdeFieldFichero.Leer(otro, nde.IdAsunto).Error_)
        ' Calcular sin fichero del ámbito: lo pide primero.
        Bd.Ejecutar("UPDATE DodoM_nde_field_fichero SET f_eliminar = NOW() WHERE id_asunto = 956003")
        Dim vistos As New List(Of String)
        Using f As New NdeFieldForm(956003, NdeField.Emp.ToString()),
              dlg As New Dialogos(vistos, DialogResult.OK)
            f.Show() : Application.DoEvents()
            Llamar(f, "OnCalcular", f, EventArgs.Empty)
        End Using
        Assert.Equal("Importa primero el fichero de LorneRel de campo: las filas de la tabla salen de él.", vistos.Single())
    End Sub

#End Region

    ''' <summary>Lo que la pantalla de la cola muestra con el filtro de estado dado.</summary>
    Private Shared Function CargarCola(f As LorneRel_ColaSubidaForm, estado As String) As DataTable
        Campo(Of ComboBox)(f, "cboGestionEstado").SelectedItem = estado
        If Campo(Of ComboBox)(f, "cboGestionEnd").Items.Count = 0 Then Llamar(f, "CargarCombosEnd")
        Llamar(f, "CargarGridGestion")
        Return DirectCast(Campo(Of BindingSource)(f, "bsGestion").DataSource, DataTable)
    End Function

#Region "Acceso a los miembros privados de los formularios"

    Friend Shared Function Campo(Of T)(obj As Object, nombre As String) As T
        Dim tipo = obj.GetType()
        Do While tipo IsNot Nothing
            Dim fi = tipo.GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
            If fi IsNot Nothing Then Return DirectCast(fi.GetValue(obj), T)
            tipo = tipo.BaseType
        Loop
        Throw New MissingFieldException(obj.GetType().Name, nombre)
    End Function

    Friend Shared Sub CampoAsignar(obj As Object, nombre As String, valor As Object)
        obj.GetType().GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(obj, valor)
    End Sub

    Friend Shared Function Llamar(obj As Object, nombre As String, ParamArray args() As Object) As Object
        Dim mi = obj.GetType().GetMethods(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).
            First(Function(m) m.Name = nombre AndAlso m.GetParameters().Length = args.Length)
        Try
            Return mi.Invoke(If(mi.IsStatic, Nothing, obj), args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

#End Region

End Class

''' <summary>Filas de obra para las pruebas: isométrico, uniones producidas, END requerido, informe y su RI.</summary>
Friend NotInheritable Class Datos
    Public IdAsunto As Integer
    Public IdIsometrico As Integer
    Public ReadOnly Uniones As New List(Of UnionEnd)

    Friend NotInheritable Class UnionEnd
        Public IdUnion As Integer
        Public CodUnion As String
        Public IdEnd As Integer
        Public IdRequerido As Integer
        Public IdInforme As Integer
        Public CodInforme As String
    End Class

    ''' <summary>Borra lo que quede del asunto (cola, WDUMP) y crea n uniones soldadas con un informe PM (id_end 6) cada una.</summary>
    Public Shared Function Nuevo(asunto As Integer, emp As Integer, n As Integer, Optional idEnd As Integer = 6) As Datos
        Bd.Ejecutar("DELETE FROM DodoM_lornerel_cola_subida WHERE id_asunto = @p0", asunto)
        Bd.Ejecutar("DELETE FROM DodoM_lornerel_sobrescritura WHERE id_asunto = @p0", asunto)
        Bd.Ejecutar("DELETE FROM dodoM_import_ficheros WHERE id_asunto = @p0", asunto)
        Bd.Ejecutar("UPDATE gstpr_wm_isometricos SET f_eliminar = NOW() WHERE id_asunto = @p0 AND f_eliminar IS NULL", asunto)
        Dim d As New Datos With {.IdAsunto = asunto}
        d.IdIsometrico = Id("INSERT INTO gstpr_wm_isometricos (id_asunto, cod_isometrico, f_crear) VALUES (@p0, @p1, NOW()) RETURNING id_isometrico", asunto, "ISO-" & asunto)
        For i = 1 To n
            Dim u As New UnionEnd With {.CodUnion = i.ToString(), .IdEnd = idEnd, .CodInforme = "PM-" & asunto & "-" & i}
            u.IdUnion = Id("INSERT INTO gstpr_wm_uniones (id_isometrico, cod_union, f_crear) VALUES (@p0, @p1, NOW()) RETURNING id_union", d.IdIsometrico, u.CodUnion)
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_produccion_union (id_union, soldador1, fecha_soldado, f_crear) VALUES (@p0, @p1, NOW() - INTERVAL 2 DAY, NOW())", u.IdUnion, emp)
            u.IdRequerido = Id("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, f_crear) VALUES (@p0, @p1, NOW()) RETURNING id_end_requerido", u.IdUnion, idEnd)
            u.IdInforme = Id("INSERT INTO gstpr_wm_end_informes (cod_end_informe, id_asunto, f_crear, e_crear) VALUES (@p0, @p1, NOW(), @p2) RETURNING id_end_informe", u.CodInforme, asunto, emp)
            Bd.Ejecutar("INSERT INTO gstpr_wm_end_requeridos_r_i (id_end_requerido, id_end_informe, f_crear, e_crear) VALUES (@p0, @p1, NOW(), @p2)", u.IdRequerido, u.IdInforme, emp)
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_end_informe (id_end_informe, id_caracteristica, valor, f_crear) VALUES (@p0, 91, '2026-12-10', NOW())", u.IdInforme)
            d.Uniones.Add(u)
        Next
        Return d
    End Function

    ''' <summary>Otra unión soldada del isométrico, con sus características generales.</summary>
    Public Shared Function UnionSoldada(d As Datos, codUnion As String, emp As Integer) As Integer
        Dim idU = Id("INSERT INTO gstpr_wm_uniones (id_isometrico, cod_union, f_crear) VALUES (@p0, @p1, NOW()) RETURNING id_union", d.IdIsometrico, codUnion)
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_produccion_union (id_union, soldador1, fecha_soldado, f_crear) VALUES (@p0, @p1, NOW() - INTERVAL 2 DAY, NOW())", idU, emp)
        Caracteristicas(idU)
        Return idU
    End Function

    Private Shared _tipo, _zona, _diam, _sch As Integer

    ''' <summary>Tipo de unión que cuenta como soldada, zona de campo (F), 2" y 3,91 mm.</summary>
    Public Shared Sub Caracteristicas(idUnion As Integer)
        ' Las filas de catálogo se quitan al acabar la prueba que las creó (RestaurarCatalogosAttribute): se crean si ya no están.
        If Id("SELECT COUNT(*) FROM gstpr_iso_tipo_union WHERE id_tipo_union = @p0", _tipo) = 0 Then
            _tipo = Id("INSERT INTO gstpr_iso_tipo_union (tipo_union, cuenta_soldadas) VALUES ('BW prueba', '1') RETURNING id_tipo_union")
            _zona = Id("INSERT INTO gstpr_wm_ubicacion (cod_ubicacion, tipo_ubicacion) VALUES ('F', 'Campo') RETURNING id_ubicacion")
            _diam = Id("INSERT INTO gstpr_iso_diametros (diametro_pulgadas, diametro_centesimal) VALUES ('2', 2) RETURNING id_diametro")
            _sch = Id("INSERT INTO gstpr_iso_schedule (`schedule`, grosor_mm) VALUES ('40', '3.91') RETURNING id_schedule")
        End If
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, tipo_union, zona_trabajo, diametro, `schedule`, f_crear) VALUES (@p0, @p1, @p2, @p3, @p4, NOW())",
                    idUnion, _tipo, _zona, _diam, _sch)
    End Sub

    ''' <summary>Una fila de la cola de subida tal como la deja la sincronización.</summary>
    Public Shared Function Encolar(asunto As Integer, u As UnionEnd, estado As String, eAutorizar As Integer) As Integer
        Return Id("INSERT INTO DodoM_lornerel_cola_subida (id_asunto, id_union, id_informe, id_end, estado, cod_isometrico, cod_union, cod_end, cod_informe, e_crear, e_autorizar, intentos, f_crear) " &
                  "SELECT @p0, @p1, @p2, @p3, @p4, CONCAT('ISO-', @p0), @p5, e.cod_end, @p6, @p7, @p7, 0, NOW() FROM gstpr_wm_end e WHERE e.id_end = @p3 RETURNING id_cola",
                  asunto, u.IdUnion, u.IdInforme, u.IdEnd, estado, u.CodUnion, u.CodInforme, eAutorizar)
    End Function

    Public Shared Function Id(sql As String, ParamArray p() As Object) As Integer
        Return Convert.ToInt32(Bd.Escalar(sql, p))
    End Function
End Class

''' <summary>
''' Escenario de NDE Field: el fichero «NDE Work Front» de LorneRel de hoy (campo) y, en un asunto,
''' tres uniones de campo con MT requerido: la 1 con informe que el WDUMP no tiene, la 2 en remesa de
''' laboratorio (hoy) sin informe y la 3 con informe que el WDUMP ya recoge; las tres designadas en el WDUMP.
''' </summary>
Friend NotInheritable Class NdeField
    Public Const Emp As Integer = 956999
    Public IdAsunto As Integer
    Public Ruta As String
    Public IdFichero As Integer
    Public D As Datos
    Public IdRemesa As Integer

    Public Shared Function Nuevo(asunto As Integer) As NdeField
        Dim n As New NdeField With {.IdAsunto = asunto}
        Bd.Ejecutar("UPDATE DodoM_nde_field_fichero SET f_eliminar = NOW() WHERE id_asunto = @p0", asunto)
        Bd.Ejecutar("UPDATE gstpr_wm_end_remesas SET f_eliminar = NOW() WHERE id_asunto = @p0", asunto)
        n.D = Datos.Nuevo(asunto, Emp, 3)
        For Each u In n.D.Uniones : Datos.Caracteristicas(u.IdUnion) : Next
        ' La 2 no tiene informe: va en una remesa de laboratorio de hoy.
        Dim u2 = n.D.Uniones(1)
        Bd.Ejecutar("UPDATE gstpr_wm_end_requeridos_r_i SET id_end_informe = NULL WHERE id_end_requerido = @p0", u2.IdRequerido)
        n.IdRemesa = Datos.Id("INSERT INTO gstpr_wm_end_remesas (cod_end_remesa, id_asunto, f_crear) VALUES (@p0, @p1, NOW()) RETURNING id_end_remesa", "REM-MT-" & asunto, asunto)
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_end_remesa (id_end_remesa, id_caracteristica, id_valor, valor, f_crear) VALUES (@p0, 87, 0, @p1, NOW())", n.IdRemesa, Date.Today.ToString("yyyy-MM-dd"))
        Bd.Ejecutar("UPDATE gstpr_wm_end_requeridos_r_i SET id_end_remesa = @p0 WHERE id_end_requerido = @p1", n.IdRemesa, u2.IdRequerido)
        Bd.Ejecutar("UPDATE gstpr_wm_datos_caracteristicas_end_informe SET valor = @p0 WHERE id_end_informe IN (@p1, @p2)", Date.Today.AddDays(-1).ToString("yyyy-MM-dd"), n.D.Uniones(0).IdInforme, n.D.Uniones(2).IdInforme)
        Wdump.Importar(asunto, (n.D.Uniones(0).IdUnion, "MT_Selected_Date", "2026-12-01"), (n.D.Uniones(1).IdUnion, "MT_Selected_Date", "2026-12-01"),
                               (n.D.Uniones(2).IdUnion, "MT_Selected_Date", "2026-12-01"), (n.D.Uniones(2).IdUnion, "MT_Report", n.D.Uniones(2).CodInforme))
        n.Ruta = Path.Combine(Path.GetTempPath(), "NDE_Work_Front_" & asunto & ".xls")
        EscribirFicheroLorneRel(n.Ruta, {("MT", 12, 5, 7), ("RT", 4, 0, 4)})
        Return n
    End Function

    ''' <summary>Lo que hacen Importar (tras sus diálogos) y Calcular día: guardar el fichero de campo de hoy y calcular.</summary>
    Public Sub ImportarYCalcular()
        Dim r = NdeFieldFichero.Leer(Ruta, IdAsunto)
        Dim ya, sustituye As Boolean
        IdFichero = NdeFieldConsultas.GuardarFichero(r.Fichero, File.ReadAllBytes(Ruta), Emp, ya, sustituye)
        Dim aviso As String = ""
        Assert.True(NdeFieldConsultas.CalcularDia(IdAsunto, Date.Today, IdFichero, "C", Emp, aviso))
    End Sub

    ''' <summary>Un «Outstanding NDE» del cliente: cabecera con las columnas que se reconocen y una fila MT por weld.</summary>
    Public Shared Sub EscribirOutstanding(ruta As String, iso As String, welds As String())
        Dim wb As New NPOI.HSSF.UserModel.HSSFWorkbook()
        Dim sh = wb.CreateSheet("Outstanding")
        sh.CreateRow(0).CreateCell(0).SetCellValue("Outstanding NDE")
        Dim cab() As String = {"Sl No", "Priority", "TestPack", "Iso Number", "Rev", "Spool No", "Weld No.", "Weld Type", "Weld Cat", "NDE Reqd"}
        Dim r2 = sh.CreateRow(2)
        For c = 0 To cab.Length - 1 : r2.CreateCell(c).SetCellValue(cab(c)) : Next
        For i = 0 To welds.Length - 1
            Dim r = sh.CreateRow(3 + i)
            r.CreateCell(0).SetCellValue(i + 1) : r.CreateCell(3).SetCellValue(iso) : r.CreateCell(4).SetCellValue("0")
            r.CreateCell(6).SetCellValue(welds(i)) : r.CreateCell(7).SetCellValue("BW") : r.CreateCell(8).SetCellValue("F") : r.CreateCell(9).SetCellValue("MT")
        Next
        Using fs = File.Create(ruta)
            wb.Write(fs)
        End Using
    End Sub

    ''' <summary>Un «NDE listing» de LorneRel: etiquetas (proyecto, área, fecha de impresión) y la tabla por tipo NDE.</summary>
    Public Shared Sub EscribirFicheroLorneRel(ruta As String, filas As (Tipo As String, Requeridas As Integer, PorEnsayar As Integer, Ensayadas As Integer)())
        Dim wb As New NPOI.HSSF.UserModel.HSSFWorkbook()
        Dim sh = wb.CreateSheet("NDE listing")
        Dim r0 = sh.CreateRow(0) : r0.CreateCell(0).SetCellValue("Project Name") : r0.CreateCell(1).SetCellValue("PM26 prueba")
        Dim r1 = sh.CreateRow(1) : r1.CreateCell(0).SetCellValue("Area") : r1.CreateCell(1).SetCellValue("FIELD")
        Dim r2 = sh.CreateRow(2) : r2.CreateCell(0).SetCellValue("Printed Date") : r2.CreateCell(1).SetCellValue(Date.Today.ToString("dd/MM/yyyy"))
        Dim cab() As String = {"NDE Type", "Total No of Joints", "Total Joints Req'd to NDE", "No of Joints Welded", "No of Joints Required NDE",
                               "No of Joints Tested", "No of Joints to Test", "No of Joints Accepted", "Remarks"}
        Dim r4 = sh.CreateRow(4)
        For c = 0 To cab.Length - 1 : r4.CreateCell(c).SetCellValue(cab(c)) : Next
        For i = 0 To filas.Length - 1
            Dim f = filas(i), r = sh.CreateRow(5 + i)
            r.CreateCell(0).SetCellValue(f.Tipo)
            For Each c In {1, 2, 3, 4} : r.CreateCell(c).SetCellValue(f.Requeridas) : Next
            r.CreateCell(5).SetCellValue(f.Ensayadas) : r.CreateCell(6).SetCellValue(f.PorEnsayar) : r.CreateCell(7).SetCellValue(f.Ensayadas)
        Next
        Using fs = File.Create(ruta)
            wb.Write(fs)
        End Using
    End Sub
End Class

''' <summary>
''' Contesta los MessageBox que abre el programa durante una prueba (bajo Xvfb no hay nadie que pulse):
''' anota su texto y los cierra con las respuestas dadas, en orden, y luego con la de defecto. Los
''' demás diálogos modales se pasan a <c>otros</c>, que los rellena y acepta.
''' </summary>
Friend NotInheritable Class Dialogos
    Implements IDisposable
    Private ReadOnly _t As New Timer With {.Interval = 100}
    Private ReadOnly _vistos As List(Of String)
    Private ReadOnly _respuestas As New Queue(Of DialogResult)
    Private ReadOnly _defecto As DialogResult
    Private ReadOnly _otros As Func(Of Form, Boolean)
    Private ReadOnly _tratados As New HashSet(Of Form)

    Public Sub New(vistos As List(Of String), defecto As DialogResult, Optional otros As Func(Of Form, Boolean) = Nothing)
        _vistos = vistos : _defecto = defecto : _otros = otros
        AddHandler _t.Tick, AddressOf Tick
        _t.Start()
    End Sub

    ''' <summary>Respuestas para los próximos MessageBox, en orden.</summary>
    Public Sub Responder(ParamArray respuestas() As DialogResult)
        _respuestas.Clear()
        For Each r In respuestas : _respuestas.Enqueue(r) : Next
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f.GetType().Name = "MessageBoxForm" Then
                Dim campo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                _vistos.Add(If(campo Is Nothing, f.Text, CStr(campo.GetValue(f))))
                f.DialogResult = If(_respuestas.Count > 0, _respuestas.Dequeue(), _defecto)
            ElseIf f.Modal AndAlso _otros IsNot Nothing AndAlso Not _tratados.Contains(f) AndAlso _otros(f) Then
                _tratados.Add(f)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _t.Stop() : _t.Dispose()
    End Sub
End Class

''' <summary>
''' El último WDUMP importado de un asunto, como lo deja la importación del cliente (J60): una fila en
''' dodoM_import_ficheros y sus líneas en las tablas de carga DodoM_import_pm25_005_wdump_csv/_ids (las
''' que leen la cola LorneRel y NDE Field), creadas aquí con las columnas que esas consultas leen.
''' </summary>
Friend NotInheritable Class Wdump
    Private Shared ReadOnly Prefijos() As String = {"RT", "UT", "MT", "PT", "PMI", "FN", "PWHT", "HT", "PADLT", "ORIF"}

    Public Shared Sub AsegurarTablas()
        Bd.Ejecutar("CREATE TABLE IF NOT EXISTS DodoM_import_pm25_005_wdump_csv (id_desglose_csv BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY, id_fichero BIGINT NOT NULL, num_linea_fichero INT NULL) DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci")
        Bd.Ejecutar("CREATE TABLE IF NOT EXISTS DodoM_import_pm25_005_wdump_ids (id_desglose_csv BIGINT NOT NULL UNIQUE, id_isometrico INT NULL, id_tramo INT NULL, id_union INT NULL)")
        Dim cols As New List(Of String) From {"ISO_Number", "Weld_No", "Rework_Code"}
        For Each p In Prefijos
            cols.AddRange({p & "_Selected_Date", p & "_Batch_No", p & "_Report", p & "_Date"})
        Next
        Bd.Ejecutar("ALTER TABLE DodoM_import_pm25_005_wdump_csv " & String.Join(", ", cols.Select(Function(c) "ADD COLUMN IF NOT EXISTS `" & c & "` TEXT NULL")))
    End Sub

    ''' <summary>Nuevo fichero WDUMP del asunto con una línea por (unión, columna, valor); devuelve su id.</summary>
    Public Shared Function Importar(asunto As Integer, ParamArray lineas() As (IdUnion As Integer, Columna As String, Valor As String)) As Integer
        AsegurarTablas()
        Dim idF = Datos.Id("INSERT INTO dodoM_import_ficheros (id_tipo_fichero, id_asunto, cod_fichero_csv, f_crear) VALUES (1, @p0, @p1, NOW()) RETURNING id_fichero_csv", asunto, "WDUMP_" & asunto & ".csv")
        For Each l In lineas
            Dim idD = Datos.Id("INSERT INTO DodoM_import_pm25_005_wdump_csv (id_fichero, ISO_Number, Weld_No, `" & l.Columna & "`) " &
                               "SELECT @p0, i.cod_isometrico, u.cod_union, @p2 FROM gstpr_wm_uniones u JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico WHERE u.id_union = @p1 RETURNING id_desglose_csv",
                               idF, l.IdUnion, l.Valor)
            Bd.Ejecutar("INSERT INTO DodoM_import_pm25_005_wdump_ids (id_desglose_csv, id_isometrico, id_union) SELECT @p0, id_isometrico, id_union FROM gstpr_wm_uniones WHERE id_union = @p1", idD, l.IdUnion)
        Next
        Return idF
    End Function
End Class
