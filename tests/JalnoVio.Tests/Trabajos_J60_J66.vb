' Drives the client-file import and client-export screens by calling the methods their buttons
' call, through reflection, against the live database reached through Bd. Each test first clears
' and seeds its own asunto id with isometrics, spools, joints, dictionary rows or control rows. It
' then runs a screen or importer method and checks the returned objects, the generated
' spreadsheets and the database rows. Llamar and Valor reach private members, and EscribirXlsx
' writes small workbooks shaped like the templates the client returns. CargarFase1Wdump must run
' before AplicarFase2, because phase 2 reads the id_fichero that phase 1 leaves on the importer
' and the _planes list that the analysis leaves on the form.
Imports System.IO
Imports System.Reflection

''' <summary>
''' Trabajos J60–J66: importación de ficheros de cliente LorneRel (WDUMP/SDUMP/FJDUMP) desde
''' LorneRel_ResumenImportacionForm, a través de los métodos que llaman sus botones.
''' </summary>
Public Class Trabajos_J60_J66
    ''' <summary>
    ''' Asunto id used only by J60, both inside the form block and by the final asserts that run
    ''' after the form is disposed; every other test declares its own id locally so that tests do
    ''' not clean each other's rows.
    ''' </summary>
    Private Const AsuntoPrueba As Integer = 922060

    ''' <summary>Llama un método (privado) del formulario o del importador como lo hace su botón.</summary>
    Private Shared Function Llamar(obj As Object, metodo As String, ParamArray args() As Object) As Object
        ' When the caller passes a bare Nothing as the only ParamArray argument, the array itself
        ' arrives as Nothing. Rebuilding it as a one-element array holding Nothing lets the
        ' parameter-count match below find one-argument methods. Callers pass CObj(Nothing) for
        ' the same purpose.
        If args Is Nothing Then args = New Object() {Nothing}
        ' Overloads are told apart only by name and parameter count, never by parameter types, and
        ' static, instance, public and private methods are all searched. If no method matches,
        ' First throws InvalidOperationException, so a renamed or re-signed screen method fails
        ' the test at this step rather than inside the assertion.
        Dim mi = obj.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).
            First(Function(m) m.Name = metodo AndAlso m.GetParameters().Length = args.Length)
        Try
            ' Reflection wraps any exception thrown inside the called method in a
            ' TargetInvocationException.
            Return mi.Invoke(obj, args)
        Catch ex As TargetInvocationException
            ' Rethrowing the inner exception lets Assert.ThrowsAny and Assert.Contains in the rule
            ' tests see the screen's own message, such as the missing-column texts checked for the
            ' Erection Progress and Flange Joint templates.
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Propiedad o campo (también privados) de un resultado.</summary>
    Private Shared Function Valor(obj As Object, nombre As String) As Object
        ' Only instance members are searched, public or private. This covers result objects such
        ' as Tablas or Ok, form controls such as dgv and lblResumen, and private state such as
        ' _planes or the nested _cnx connection.
        Const F = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        ' A property with the name wins over a field; the field is read only when no such property
        ' exists.
        Dim pi = obj.GetType().GetProperty(nombre, F)
        If pi IsNot Nothing Then Return pi.GetValue(obj)
        ' If the name is neither a property nor a field, GetField returns Nothing and the GetValue
        ' call throws NullReferenceException, so a mistyped member name fails loudly.
        Return obj.GetType().GetField(nombre, F).GetValue(obj)
    End Function

    ''' <summary>Libro .xlsx pequeño como los que devuelve el portal del cliente (cabecera en la fila 1).</summary>
    Private Shared Sub EscribirXlsx(ruta As String, ParamArray filas()() As String)
        ' Each array in filas becomes one row, starting at row index 0, so the first array is the
        ' header row that the template readers look for.
        EscribirXlsxHoja(ruta, "Sheet1", filas)
    End Sub

    ''' <summary>
    ''' Writes one sheet with the given name. J60 needs the sheet to be called WDUMP for the Excel
    ''' branch of phase 1, while every other caller goes through EscribirXlsx with the default sheet
    ''' name.
    ''' </summary>
    Private Shared Sub EscribirXlsxHoja(ruta As String, nombreHoja As String, filas()() As String)
        ' XSSF produces the .xlsx format, which matches the extension of every path passed in by
        ' the tests.
        Dim wb As New NPOI.XSSF.UserModel.XSSFWorkbook()
        Dim hoja = wb.CreateSheet(nombreHoja)
        For i = 0 To filas.Length - 1
            Dim fila = hoja.CreateRow(i)
            For j = 0 To filas(i).Length - 1
                ' An empty string creates no cell at that column, so the row is left with a gap
                ' rather than a cell holding an empty string. This models client templates whose
                ' date and report columns come back blank for the screen to fill in.
                If filas(i)(j).Length > 0 Then fila.CreateCell(j).SetCellValue(filas(i)(j))
            Next
        Next
        ' File.Create overwrites an existing file, which lets J60 and the spool/flange rule test
        ' write successive workbooks to the same path.
        Using fs = File.Create(ruta)
            wb.Write(fs)
        End Using
    End Sub

    ''' <summary>
    ''' The delete followed by the insert leaves exactly one asunto row with this id and code on
    ''' every run, whatever an earlier run left behind.
    ''' </summary>
    Private Shared Sub PrepararAsunto(idAsunto As Integer, codigo As String)
        Bd.Ejecutar("DELETE FROM asuntos WHERE id_asunto = @p0", idAsunto)
        Bd.Ejecutar("INSERT INTO asuntos (id_asunto, asunto) VALUES (@p0, @p1)", idAsunto, codigo)
    End Sub

    ''' <summary>
    ''' Deja el asunto de prueba sin importaciones previas y con el diccionario que casa ISO Number /
    ''' Spool No. / Weld No. (WDUMP), ISO Number / Spool No. (SDUMP) e ISO Number / BT No. (FJDUMP) con
    ''' isométricos, tramos y uniones, filtrando por la isométrica.
    ''' </summary>
    Private Shared Sub PrepararImportacion(idAsunto As Integer, codigo As String)
        ' Order matters: the asunto row must exist before the dictionary and file registry rows
        ' below refer to its id.
        PrepararAsunto(idAsunto, codigo)
        ' Each asunto owns nine staging tables, three file types times three suffixes. For code
        ' J60TEST and type wdump, for example, they are DodoM_import_j60test_wdump_ids,
        ' ..._conflictos and ..._csv. Dropping them forces phase 1 to recreate them against the
        ' dictionary seeded below.
        For Each tipo In {"wdump", "sdump", "fjdump"}
            For Each sufijo In {"ids", "conflictos", "csv"}
                ' The table name is built by concatenation, so it is backtick-quoted; the code
                ' comes only from the test's own constants, lower-cased to match the names phase 1
                ' uses.
                Bd.Ejecutar("DROP TABLE IF EXISTS `DodoM_import_" & codigo.ToLowerInvariant() & "_" & tipo & "_" & sufijo & "`")
            Next
        Next
        ' Joints and spools are deleted before isometrics because both are found by joining to the
        ' isometrics of the asunto; deleting the isometrics first would leave those joins with
        ' nothing to match.
        Bd.Ejecutar("DELETE FROM dodoM_import_ficheros WHERE id_asunto = @p0", idAsunto)
        Bd.Ejecutar("DELETE u FROM gstpr_wm_uniones u JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico WHERE i.id_asunto = @p0", idAsunto)
        Bd.Ejecutar("DELETE t FROM gstpr_wm_tramos t JOIN gstpr_wm_isometricos i ON i.id_isometrico = t.id_isometrico WHERE i.id_asunto = @p0", idAsunto)
        Bd.Ejecutar("DELETE FROM gstpr_wm_isometricos WHERE id_asunto = @p0", idAsunto)
        ' The dictionary rows are removed last and then rebuilt below, so each run starts from
        ' exactly the mapping written here.
        Bd.Ejecutar("DELETE FROM dodoM_import_diccionario WHERE id_asunto = @p0", idAsunto)
        ' @p6 fills both col_or_id and campo_tabla_ids, and @p9, the file type, is passed last.
        ' For the ISO row the arguments give campo ISO Number, is_principal 1, orden_resolucion 1,
        ' the isometrics table read by cod_isometrico, id_isometrico twice, col_or_id_aux1
        ' id_asunto and col_dt_id_aux1 NULL.
        Const Ins = "INSERT INTO dodoM_import_diccionario (campo, id_asunto, id_tipo_fichero, is_importable, is_principal, orden_resolucion, " &
                    "tabla_origen, col_or_lectura, col_or_id, campo_tabla_ids, col_or_id_aux1, col_dt_id_aux1) VALUES (@p0, @p1, @p9, 1, @p2, @p3, @p4, @p5, @p6, @p6, @p7, @p8)"
        ' Each tuple is (file type id, spool column, joint column), and Nothing skips that row.
        ' Type 1 gets ISO, Spool No. and Weld No.; type 2 gets ISO and Spool No.; type 3 gets ISO
        ' and BT No., matching the three dumps named in the summary above.
        For Each t In {(1, "Spool No.", "Weld No."), (2, "Spool No.", Nothing), (3, Nothing, "BT No.")}
            ' The ISO row is the principal key with resolution order 1 and is filtered by
            ' id_asunto, so it is resolved before any spool or joint of the same file.
            Bd.Ejecutar(Ins, "ISO Number", idAsunto, 1, 1, "gstpr_wm_isometricos", "cod_isometrico", "id_isometrico", "id_asunto", DBNull.Value, t.Item1)
            ' Spools resolve second, within their isometric: col_or_id_aux1 is id_isometrico and
            ' col_dt_id_aux1 names the ISO Number column of the file that supplies it.
            If t.Item2 IsNot Nothing Then Bd.Ejecutar(Ins, t.Item2, idAsunto, 0, 2, "gstpr_wm_tramos", "cod_tramo", "id_tramo", "id_isometrico", "ISO Number", t.Item1)
            ' Joints and flange bolts resolve third, through the same ISO Number link as spools,
            ' so a code repeated on two isometrics does not collide.
            If t.Item3 IsNot Nothing Then Bd.Ejecutar(Ins, t.Item3, idAsunto, 0, 3, "gstpr_wm_uniones", "cod_union", "id_union", "id_isometrico", "ISO Number", t.Item1)
        Next
        ' Fecha (is_fecha): Weld Date pasa a DATE en la tabla de ids y la fase 2 la escribe en la producción de la unión.
        Bd.Ejecutar("INSERT INTO dodoM_import_diccionario (campo, id_asunto, id_tipo_fichero, is_importable, is_fecha, tipo_dato, formato, " &
                    "tabla_origen, col_or_lectura, col_or_id, campo_tabla_ids, tabla_destino, col_dt_lectura, col_dt_id_aux1, col_or_id_aux1) " &
                    "VALUES ('Weld Date', @p0, 1, 1, 1, 'FECHA', 'dd-MMM-yyyy', 'gstpr_wm_datos_produccion_union', 'fecha_soldado', 'fecha_soldado', " &
                    "'fecha_soldado', 'gstpr_wm_datos_produccion_union', 'fecha_soldado', 'id_union', 'id_union')", idAsunto)
        ' SDUMP, modo FECHA_ETAPA: ERECTED pasa a la fecha de la etapa 15 del spool.
        Bd.Ejecutar("INSERT INTO dodoM_import_diccionario (campo, id_asunto, id_tipo_fichero, is_importable, modo_dml, tabla_destino, col_dt_id, " &
                    "col_dt_id_aux1, col_dt_id_aux2, id_etapa_destino) VALUES ('ERECTED', @p0, 2, 1, 'FECHA_ETAPA', 'DodoM_tramos_fechas_datos', " &
                    "'f_etapa', 'id_tramo', 'id_etapa_produccion', 15)", idAsunto)
    End Sub

    ''' <summary>
    ''' A new importer is built for each call, bound to the asunto id passed as text, so per-run
    ''' state such as UltimoIdFichero and UltimoError starts empty for each test.
    ''' </summary>
    Private Shared Function NuevoImportador(idAsunto As Integer) As importacion_datos_cliente
        Return New importacion_datos_cliente(New Conexion(Nothing), idAsunto.ToString(), "j22test", "1")
    End Function

    ''' <summary>Isométrica, spool y unión del asunto con su fila de producción; devuelve id_union.</summary>
    Private Shared Function CrearUnionSoldada(idAsunto As Integer, iso As String, spool As String, union As String, fechaSoldado As Object) As Integer
        ' Each insert takes the id returned by the previous one, so the chain always goes
        ' isometric, spool, joint. Calling this twice with the same ISO code creates two isometric
        ' rows with that code, which J64 and the flange rule test rely on.
        Dim idIso = CInt(Bd.Escalar("INSERT INTO gstpr_wm_isometricos (id_asunto, cod_isometrico, f_crear) VALUES (@p0, @p1, NOW()) RETURNING id_isometrico", idAsunto, iso))
        Dim idTramo = CInt(Bd.Escalar("INSERT INTO gstpr_wm_tramos (id_isometrico, cod_tramo, f_crear) VALUES (@p0, @p1, NOW()) RETURNING id_tramo", idIso, spool))
        Dim idUnion = CInt(Bd.Escalar("INSERT INTO gstpr_wm_uniones (id_isometrico, id_tramo, cod_union, f_crear) VALUES (@p0, @p1, @p2, NOW()) RETURNING id_union", idIso, idTramo, union))
        ' fechaSoldado may be DBNull.Value to model a joint that exists but has no weld date, as
        ' the spool and flange tests use.
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_produccion_union (id_union, fecha_soldado, f_crear) VALUES (@p0, @p1, NOW())", idUnion, fechaSoldado)
        Return idUnion
    End Function

    <Fact>
    Public Sub J62_Generar_fichero_produccion_por_fecha()
        Const idAsunto = 922062
        PrepararAsunto(idAsunto, "J62TEST")
        ' A single DELETE with LEFT JOIN removes the lots of the asunto together with their
        ' details, including lots that have no detail rows.
        Bd.Ejecutar("DELETE l, d FROM DodoM_cliente_uniones_envio_lote l LEFT JOIN DodoM_cliente_uniones_envio_det d ON d.id_envio_lote = l.id_envio_lote WHERE l.id_asunto = @p0", idAsunto)
        Bd.Ejecutar("DELETE FROM gstpr_wm_isometricos WHERE id_asunto = @p0", idAsunto)
        ' W1 is welded on the test day at 10:00 and W9 the day before, so only W1 belongs in the
        ' daily production file; the time of day must not push it out.
        Dim fecha As New Date(2025, 4, 7)
        Dim idSoldada = CrearUnionSoldada(idAsunto, "J62-ISO-1", "SP01", "W1", fecha.AddHours(10))
        CrearUnionSoldada(idAsunto, "J62-ISO-2", "SP01", "W9", fecha.AddDays(-1))
        ' Soldada el mismo día y anulada (Gestion_Uniones «anular»): no va al fichero.
        Bd.Ejecutar("UPDATE gstpr_wm_uniones SET f_anular = NOW() WHERE id_union = @p0", CrearUnionSoldada(idAsunto, "J62-ISO-3", "SP01", "W2", fecha.AddHours(12)))
        Using frm As New LorneRel_ResumenImportacionForm(NuevoImportador(idAsunto))
            ' Lo que hace btnClienteGenerarProduccionFecha tras la vista previa y el «Sí».
            Dim res = Llamar(frm, "EjecutarDatasetProduccionClientePorFecha", fecha, True, True, False, CType(fecha, Date?))
            ' The result's Tablas go through ObtenerTablaDatasetEnvioCliente to pick the dataset
            ' table the preview shows.
            Dim dataset = CType(Llamar(frm, "ObtenerTablaDatasetEnvioCliente", Valor(res, "Tablas")), DataTable)
            ' One row is expected: W9 falls outside the day, and W2 is excluded by its f_anular
            ' even though it was welded that same day.
            Assert.Equal(1, dataset.Rows.Count)
            Assert.Equal("W1", CStr(dataset.Rows(0)("Weld No.")))
            ' Weld Date comes out as day, abbreviated English month and four-digit year, with the
            ' 10:00 time dropped.
            Assert.Equal("07-Apr-2025", CStr(dataset.Rows(0)("Weld Date")))
            ' Builds the table that is actually written to Excel from the preview dataset; the
            ' flag meanings are exercised in the production rule test below.
            Dim exportable = CType(Llamar(frm, "ConstruirDatasetExportableProduccion", dataset, True, True), DataTable)
            ' The file name starts with the date as day, month and year digits with no separators,
            ' followed by the fixed Import_Weld Progress.xls suffix.
            Dim ruta = CStr(Llamar(frm, "GuardarDatasetProduccionClienteEnExcel", exportable, fecha, False, CType(fecha, Date?)))
            Assert.EndsWith("07042025-Import_Weld Progress.xls", ruta)
            Assert.True(File.Exists(ruta), ruta)
            Using fs = File.OpenRead(ruta)
                ' Cabeceras de la plantilla en la fila 8, sobre los datos desde la fila 9.
                Dim hoja = NPOI.SS.UserModel.WorkbookFactory.Create(fs).GetSheetAt(0)
                ' Row index 7 is the eighth sheet row; columns 0, 13 and 19 hold the ISO, weld
                ' date and welder headers of the template.
                Assert.Equal("ISO Number|Weld Date|Welder", hoja.GetRow(7).GetCell(0).StringCellValue & "|" & hoja.GetRow(7).GetCell(13).StringCellValue & "|" & hoja.GetRow(7).GetCell(19).StringCellValue)
                ' Row index 8, the first data row, holds the only joint of the dataset.
                Assert.Equal("J62-ISO-1", hoja.GetRow(8).GetCell(0).StringCellValue)
            End Using
            ' Running the dataset registers a send lot, and its detail row points at the welded
            ' joint.
            Dim idLote = CLng(Valor(res, "IdEnvioLote"))
            Assert.True(idLote > 0)
            Assert.Equal(CLng(idSoldada), CLng(Bd.Escalar("SELECT id_union FROM DodoM_cliente_uniones_envio_det WHERE id_envio_lote = @p0", idLote)))
            ' Marcada para reenvío en «No homologadas» y luego anulada: «Generar reenvío homologadas» tampoco la envía.
            Bd.Escalar("CALL sp_cliente_uniones_marcar_resuelta_para_reenvio(@p0, 'j62', 'j22test')", idSoldada)
            Bd.Ejecutar("UPDATE gstpr_wm_uniones SET f_anular = NOW() WHERE id_union = @p0", idSoldada)
            ' The resend run sees only the annulled joint, so it returns an empty dataset and, as
            ' the next assert shows, creates no lot and reports id 0.
            Dim reenvio = Llamar(frm, "EjecutarDatasetReenvioHomologadasCliente", True, True)
            Assert.Equal(0, CType(Llamar(frm, "ObtenerTablaDatasetEnvioCliente", Valor(reenvio, "Tablas")), DataTable).Rows.Count)
            Assert.Equal(0L, CLng(Valor(reenvio, "IdEnvioLote")))
        End Using
    End Sub

    <Fact>
    Public Sub J63_Solicitud_spools_y_relleno_Erection_Progress()
        Const idAsunto = 922063
        PrepararAsunto(idAsunto, "J63TEST")
        Bd.Ejecutar("DELETE FROM DodoM_cliente_spools_envio_lote WHERE id_asunto = @p0", idAsunto)
        Bd.Ejecutar("DELETE FROM gstpr_wm_isometricos WHERE id_asunto = @p0", idAsunto)
        Dim idUnion = CrearUnionSoldada(idAsunto, "J63-ISO-1", "SP01", "W1", DBNull.Value)
        ' The spool is reached through the joint because CrearUnionSoldada returns only the joint
        ' id.
        Dim idTramo = CInt(Bd.Escalar("SELECT id_tramo FROM gstpr_wm_uniones WHERE id_union = @p0", idUnion))
        ' Hito ERECTED (etapa 15) del spool, aún no solicitado a LorneRel.
        Bd.Ejecutar("INSERT INTO DodoM_tramos_fechas_datos (id_tramo, id_etapa_produccion, f_etapa, f_crear) VALUES (@p0, 15, '2025-05-02', NOW())", idTramo)
        Dim hoy = Date.Today
        ' WELDED BOLT (etapa 19) con fecha futura: ni se solicita ni se rellena.
        Bd.Ejecutar("INSERT INTO DodoM_tramos_fechas_datos (id_tramo, id_etapa_produccion, f_etapa, f_crear) VALUES (@p0, 19, @p1, NOW())", idTramo, hoy.AddDays(5))
        Using frm As New LorneRel_ResumenImportacionForm(NuevoImportador(idAsunto))
            ' Botón 1: solicitud confirmada (segunda llamada del handler) y fichero 1.
            Dim sol = Llamar(frm, "EjecutarSolicitudSpoolsCliente", hoy, True)
            Dim dt = CType(Llamar(frm, "ObtenerTablaSolicitudSpools", Valor(sol, "Tablas")), DataTable)
            Assert.Equal(1, dt.Rows.Count)
            Dim fichero1 = CStr(Llamar(frm, "GuardarSolicitudSpoolsEnExcel", dt, hoy))
            Assert.True(File.Exists(fichero1), fichero1)
            ' The lot id from the request is what the second button resolves, analyses and fills.
            Dim idLote = CLng(Valor(sol, "IdEnvioLoteSpool"))
            Assert.True(idLote > 0)
            ' Botón 2: LorneRel devuelve la plantilla con el spool y la columna ERECTED vacía.
            Assert.Equal(idLote, CLng(Llamar(frm, "ResolverIdEnvioLoteSpoolsActivo")))
            ' A Guid in the temp file name keeps runs from reusing an old template.
            Dim rutaPlantilla = Path.Combine(Path.GetTempPath(), "j63_ep_" & Guid.NewGuid().ToString("N") & ".xlsx")
            EscribirXlsx(rutaPlantilla, {"ISO Number", "Spool No.", "FABRICATED", "ERECTED", "WELDED BOLT"}, {"J63-ISO-1", "SP01", "", "", ""})
            Dim fechas = Llamar(frm, "CargarFechasSpoolsExportBd")
            Dim det = Llamar(frm, "CargarDetalleLoteSpools", idLote)
            ' The analysis matches template rows against the lot detail by ISO and spool; zero not
            ' returned means the requested spool was found in the template.
            Dim analisis = Llamar(frm, "AnalizarPlantillaErectionProgress", rutaPlantilla, fechas, det, idLote)
            Assert.Equal(0, CInt(Valor(analisis, "TotalNoDevueltos")))
            ' Con los otros títulos admitidos de las columnas clave («ISO No.», «Spool Number») el spool también se encuentra.
            Dim rutaAlt = Path.Combine(Path.GetTempPath(), "j63_ep_alt_" & Guid.NewGuid().ToString("N") & ".xlsx")
            EscribirXlsx(rutaAlt, {"ISO No.", "Spool Number", "FABRICATED", "ERECTED", "WELDED BOLT"}, {"J63-ISO-1", "SP01", "", "", ""})
            Dim analisisAlt = Llamar(frm, "AnalizarPlantillaErectionProgress", rutaAlt, fechas, det, idLote)
            ' The alternative header titles still yield one matched row, so column lookup accepts
            ' either title for each key.
            Assert.Equal(1, CInt(Valor(analisisAlt, "TotalEnPlantilla")))
            Assert.Equal(0, CInt(Valor(analisisAlt, "TotalNoDevueltos")))
            ' Filling uses the earlier analysis and the database dates, so only the requested
            ' spool with a past ERECTED date is written; the future WELDED BOLT date is left out.
            Dim res = Llamar(frm, "RellenarPlantillaErection", rutaPlantilla, idLote, analisis, fechas)
            Assert.Equal(1, CInt(Valor(res, "FilasRellenadas")))
            ' The filled file is read back through the same template reader the screen uses, to
            ' check that its first row still carries the ISO code.
            Dim leida = ErectionProgressXlsxReader.LeerPlantilla(CStr(Valor(res, "RutaSalida")))
            Assert.Equal("J63-ISO-1", leida.Filas(0).IsoNumber)
            ' After filling, the lot is closed and its detail is marked as found in the template.
            Assert.Equal("CERRADO", CStr(Bd.Escalar("SELECT estado_lote FROM DodoM_cliente_spools_envio_lote WHERE id_envio_lote_spool = @p0", idLote)))
            Assert.Equal("EN_PLANTILLA", CStr(Bd.Escalar("SELECT estado_reconciliacion FROM DodoM_cliente_spools_envio_det WHERE id_envio_lote_spool = @p0", idLote)))
        End Using
    End Sub

    <Fact>
    Public Sub J64_Solicitud_bridadas_y_relleno_Flange_Joint()
        Const idAsunto = 922064
        PrepararAsunto(idAsunto, "J64TEST")
        Bd.Ejecutar("DELETE FROM gstpr_wm_isometricos WHERE id_asunto = @p0", idAsunto)
        Dim idUnion = CrearUnionSoldada(idAsunto, "J64-ISO-1", "SP01", "BT7", DBNull.Value)
        ' Only fecha_apriete is set; the weld date stays empty because flange bolts are tracked by
        ' tightening date.
        Bd.Ejecutar("UPDATE gstpr_wm_datos_produccion_union SET fecha_apriete = '2025-06-03' WHERE id_union = @p0", idUnion)
        ' Otra BT7 de la ISO, apretada y anulada (Gestion_Uniones «anular»): ni se solicita ni hace ambigua la clave del relleno.
        Bd.Ejecutar("UPDATE gstpr_wm_datos_produccion_union p JOIN gstpr_wm_uniones u ON u.id_union = p.id_union SET p.fecha_apriete = '2025-06-04', u.f_anular = NOW() WHERE u.id_union = @p0", CrearUnionSoldada(idAsunto, "J64-ISO-1", "SP02", "BT7", DBNull.Value))
        Using frm As New LorneRel_ResumenImportacionForm(NuevoImportador(idAsunto))
            ' Botón 1: aprietes pendientes y fichero 1 sobre la plantilla Flange_Solicitud_LorneRel.
            Dim sol = Llamar(frm, "CargarDatasetSolicitudBridadas")
            ' The request result exposes its table as Dataset rather than through a Tablas list.
            Dim dt = CType(Valor(sol, "Dataset"), DataTable)
            Assert.Equal(1, dt.Rows.Count)
            ' FLANGE NO carries the joint code; only one row remains after the annulled duplicate
            ' is excluded.
            Assert.Equal("BT7", CStr(dt.Rows(0)("FLANGE NO")))
            ' The request file is written on top of the flange request template and its path is
            ' returned.
            Dim fichero1 = CStr(Llamar(frm, "GuardarSolicitudBridadasEnExcel", dt))
            Assert.True(File.Exists(fichero1), fichero1)
            ' Botón 2: FlangeJointProgress devuelto por LorneRel.
            Dim ruta = Path.Combine(Path.GetTempPath(), "j64_fj_" & Guid.NewGuid().ToString("N") & ".xlsx")
            ' The header uses "Iso Number" in this casing and includes every fill column, so the
            ' column check on the next call passes.
            EscribirXlsx(ruta, {"Iso Number", "BT No.", "JOINT DATE", "REPORT NBR", "JOINTER", "TAG NBR", "TIGHTENING TOOL ID"},
                         {"J64-ISO-1", "BT7", "", "", "", "", ""})
            Dim plantilla = FlangeJointXlsxReader.LeerPlantilla(ruta)
            ' Throws when a fill column is missing, as the rule test below shows with a template
            ' that lacks JOINTER.
            Llamar(frm, "ValidarColumnasRellenoFlangeJoint", plantilla)
            Dim datos = Llamar(frm, "CargarDatasetRellenoBridadas")
            ' Keys are built from ISO code plus BT number, so the annulled BT7 on the same ISO
            ' must be left out for the key to stay unique.
            Dim claves = Llamar(frm, "ConstruirDiccionarioRellenoBridadas", datos)
            ' Writes the tightening date into each template row whose key has exactly one match
            ' and returns the output path and row count.
            Dim res = Llamar(frm, "EscribirRellenoFlangeJoint", ruta, plantilla, claves)
            Assert.Equal(1, CInt(Valor(res, "FilasEscritas")))
            Using fs = File.OpenRead(CStr(Valor(res, "RutaSalida")))
                Dim hoja = New NPOI.XSSF.UserModel.XSSFWorkbook(fs).GetSheetAt(0)
                ' Row index 1 is the first data row and column 2 is JOINT DATE, written as text in
                ' day, abbreviated month and year form.
                Assert.Equal("03-Jun-2025", hoja.GetRow(1).GetCell(2).StringCellValue)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub J65_Scripts_control_cliente_rechazadas_y_comparar_envio()
        Const idAsunto = 922065
        PrepararAsunto(idAsunto, "J65TEST")
        Bd.Ejecutar("DELETE FROM DodoM_cliente_uniones_control WHERE id_asunto = @p0", idAsunto)
        Bd.Ejecutar("DELETE FROM gstpr_wm_isometricos WHERE id_asunto = @p0", idAsunto)
        Dim idEnFichero = CrearUnionSoldada(idAsunto, "J65-ISO-1", "SP01", "W1", New Date(2025, 7, 1))
        Dim idNueva = CrearUnionSoldada(idAsunto, "J65-ISO-2", "SP01", "W2", New Date(2025, 7, 2))
        ' Soldada, fuera del fichero y anulada: no se compara ni se registra.
        Bd.Ejecutar("UPDATE gstpr_wm_uniones SET f_anular = NOW() WHERE id_union = @p0", CrearUnionSoldada(idAsunto, "J65-ISO-3", "SP01", "W3", New Date(2025, 7, 3)))
        ' Only W1 has a control row: it was sent and carries the client's rejection reason, which
        ' the script must apply.
        Bd.Ejecutar("INSERT INTO DodoM_cliente_uniones_control (id_asunto, id_union, estado_control, cliente_motivo_rechazo) VALUES (@p0, @p1, 'ENVIADA', 'Falta WPS')", idAsunto, idEnFichero)
        ' Fichero de referencia (último WDUMP descargado) con la unión W1 casada en sus tablas de control.
        Bd.Ejecutar("DROP TABLE IF EXISTS DodoM_import_j65test_wdump_ids")
        Bd.Ejecutar("DROP TABLE IF EXISTS DodoM_import_j65test_wdump_csv")
        Bd.Ejecutar("CREATE TABLE DodoM_import_j65test_wdump_csv (id_desglose_csv BIGINT PRIMARY KEY, id_fichero BIGINT)")
        Bd.Ejecutar("CREATE TABLE DodoM_import_j65test_wdump_ids (id_desglose_csv BIGINT PRIMARY KEY, id_union INT)")
        ' Links staging row 1 to file id 9650, the same id passed later as the reference file for
        ' the comparison.
        Bd.Ejecutar("INSERT INTO DodoM_import_j65test_wdump_csv VALUES (1, 9650)")
        ' Staging row 1 is matched to W1, so W1 counts as present in the reference file.
        Bd.Ejecutar("INSERT INTO DodoM_import_j65test_wdump_ids VALUES (1, @p0)", idEnFichero)
        Using frm As New LorneRel_ResumenImportacionForm(NuevoImportador(idAsunto))
            ' «Aplicar rechazadas»: el script de db/ con SET @id_asunto sustituido, como EjecutarScriptControlClienteAsync.
            Dim script = File.ReadAllText(Path.Combine(RaizRepositorio(), "src", "db", "aplicar_rechazadas_por_fichero_pre.sql"))
            ' Replaces the value of the SET @id_asunto line in the script with the test asunto, as
            ' the screen does before running it.
            Dim sql = CStr(Llamar(frm, "AplicarVariablesSetSql", script, New Dictionary(Of String, String) From {{"id_asunto", idAsunto.ToString()}}))
            ' Runs the whole multi-statement script and collects one DataTable for each result set
            ' it returns.
            Dim tablas = CType(Llamar(frm, "EjecutarSqlMultiplesResultados", sql), List(Of DataTable))
            ' The script returns exactly two result sets for this data.
            Assert.Equal(2, tablas.Count)
            ' Applying the script moves W1 from sent to pending with a client-rejection reason.
            Assert.Equal("RECHAZADA_CLIENTE", CStr(Bd.Escalar("SELECT motivo_pendiente FROM DodoM_cliente_uniones_control WHERE id_union = @p0", idEnFichero)))
            ' «Comparar datos a enviar» contra id_fichero_ref: solo sale la unión soldada que no está en el fichero.
            Dim res = CType(Llamar(frm, "EjecutarComparacionEnvioCliente", 9650L), List(Of DataTable))
            ' The dataset is found by its Weld No. column rather than by position among the
            ' returned tables.
            Dim dataset = res.First(Function(t) t.Columns.Contains("Weld No."))
            Assert.Equal({"W2"}, dataset.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Weld No."))).ToArray())
            ' The comparison also records a send lot; its newest detail row points at W2.
            Assert.Equal(CLng(idNueva), CLng(Bd.Escalar("SELECT d.id_union FROM DodoM_cliente_uniones_envio_det d JOIN DodoM_cliente_uniones_envio_lote l " &
                                                        "ON l.id_envio_lote = d.id_envio_lote WHERE l.id_asunto = @p0 ORDER BY d.id_envio_lote DESC LIMIT 1", idAsunto)))
        End Using
    End Sub

    <Fact>
    Public Sub J66_No_homologadas_y_vigencia_coladas()
        Const idAsunto = 922066
        PrepararAsunto(idAsunto, "J66TEST")
        Bd.Ejecutar("DELETE FROM DodoM_cliente_uniones_control WHERE id_asunto = @p0", idAsunto)
        Bd.Ejecutar("DELETE FROM DodoM_material_aporte_colada_vigencia WHERE id_asunto = @p0", idAsunto)
        ' Hash rows are deleted through a join to the WPS before the WPS rows themselves, since
        ' that join is the only way to find them.
        Bd.Ejecutar("DELETE h FROM DodoM_combinaciones_wps_hash h JOIN gstpr_calidad_wps w ON w.id_wps = h.id_wps WHERE w.procedimiento = 'WPS-J66-GTAW'")
        Bd.Ejecutar("DELETE FROM DodoM_HomologacionSoldadores WHERE cod_empleado = '922066'")
        Bd.Ejecutar("DELETE FROM gstpr_calidad_wps WHERE procedimiento = 'WPS-J66-GTAW'")
        Bd.Ejecutar("DELETE FROM gstpr_calidad_material_base WHERE material_base = 'ER70S-J66'")
        Bd.Ejecutar("DELETE FROM gstpr_wm_isometricos WHERE id_asunto = @p0", idAsunto)
        Dim idUnion = CrearUnionSoldada(idAsunto, "J66-ISO-1", "SP01", "W1", New Date(2025, 8, 1))
        ' The joint has a welder and process but no stored WPS, which is the case the CASABLE view
        ' reports.
        Bd.Ejecutar("UPDATE gstpr_wm_datos_produccion_union SET soldador1 = 922066, proceso_soldadura = 'GTAW', wps = NULL WHERE id_union = @p0", idUnion)
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, tipo_union, f_crear) VALUES (@p0, 'BW', NOW())", idUnion)
        ' Creates a WPS for GTAW and homologates welder 922066 on it, so a compatible and current
        ' WPS exists for the joint.
        Dim idWps = CInt(Bd.Escalar("INSERT INTO gstpr_calidad_wps (procedimiento, e_todos) VALUES ('WPS-J66-GTAW', 0) RETURNING id_wps"))
        Bd.Ejecutar("INSERT INTO DodoM_combinaciones_wps_hash (id_wps, proceso_soldadura, f_crear) VALUES (@p0, 'GTAW', NOW())", idWps)
        Bd.Ejecutar("INSERT INTO DodoM_HomologacionSoldadores (cod_empleado, id_wps, f_homologacion, f_crear) VALUES ('922066', @p0, '2024-01-01', NOW())", idWps)
        ' The log row is what puts the joint in the not-homologated list.
        Bd.Ejecutar("INSERT INTO DodoM_wps_no_homologado_log (id_union, cod_empleado, f_soldado, proceso_soldadura, f_crear) VALUES (@p0, '922066', '2025-08-01', 'GTAW', NOW())", idUnion)
        ' No homologadas: vista «Solo casables» y marcado en lote (lo que ejecuta MarcarCasablesLote tras el «Sí»).
        Using frm As New LorneRel_NoHomologadasForm(idAsunto, "j22test")
            ' Loads the list filtered to joints that can be matched; the grid's DataSource is then
            ' read back as a DataTable.
            Llamar(frm, "CargarRevalidacion", "CASABLE")
            Dim dt = CType(CType(Valor(frm, "dgv"), DataGridView).DataSource, DataTable)
            Assert.Equal(1, dt.Rows.Count)
            ' CASADA_SIN_WPS is expected for a joint with no stored WPS for which a homologated
            ' WPS matches.
            Assert.Equal("CASADA_SIN_WPS", CStr(dt.Rows(0)("estado")))
            ' Batch marking with the form's resolution reason writes the matched WPS into
            ' production and moves the control row to pending resend.
            Bd.Escalar("CALL sp_no_homologadas_marcar_resueltas_para_reenvio(@p0, 0, 'j22test', 1, @p1)", idAsunto, CStr(Llamar(frm, "ObtenerMotivoResolucion")))
            Assert.Equal(CLng(idWps), CLng(Bd.Escalar("SELECT wps FROM gstpr_wm_datos_produccion_union WHERE id_union = @p0", idUnion)))
            Assert.Equal("PENDIENTE_REENVIO", CStr(Bd.Escalar("SELECT estado_control FROM DodoM_cliente_uniones_control WHERE id_union = @p0", idUnion)))
        End Using
        ' «Generar reenvío homologadas» recoge la unión resuelta y la deja reenviada.
        Using frm As New LorneRel_ResumenImportacionForm(NuevoImportador(idAsunto))
            ' The resend picks up the resolved joint and writes the WPS procedure name into the
            ' dataset.
            Dim res = Llamar(frm, "EjecutarDatasetReenvioHomologadasCliente", True, True)
            Dim dataset = CType(Llamar(frm, "ObtenerTablaDatasetEnvioCliente", Valor(res, "Tablas")), DataTable)
            Assert.Equal("WPS-J66-GTAW", CStr(dataset.Rows(0)("WPS No.")))
            ' After the resend dataset is generated, the control state moves on to resent.
            Assert.Equal("REENVIADA", CStr(Bd.Escalar("SELECT estado_control FROM DodoM_cliente_uniones_control WHERE id_union = @p0", idUnion)))
        End Using
        ' J5: soldada el 01/04/2026 con el WPS guardado en que la homologación del soldador caducó el 10/01/2026; WPS-J66-GTAW es compatible y vigente.
        Dim idJ5 = CrearUnionSoldada(idAsunto, "J66-ISO-2", "SP01", "J5", New Date(2026, 4, 1))
        Dim idWpsCaducado = CInt(Bd.Escalar("INSERT INTO gstpr_calidad_wps (procedimiento, e_todos) VALUES ('WPS-J66-SMAW', 0) RETURNING id_wps"))
        ' Stores the WPS whose homologation date lies before the weld, so the stored WPS is
        ' expired for this joint.
        Bd.Ejecutar("UPDATE gstpr_wm_datos_produccion_union SET soldador1 = 922066, proceso_soldadura = 'GTAW', wps = @p1 WHERE id_union = @p0", idJ5, idWpsCaducado)
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, tipo_union, f_crear) VALUES (@p0, 'BW', NOW())", idJ5)
        Bd.Ejecutar("INSERT INTO DodoM_HomologacionSoldadores (cod_empleado, id_wps, f_homologacion, f_crear) VALUES ('922066', @p0, '2023-01-10', NOW())", idWpsCaducado)
        Bd.Ejecutar("INSERT INTO DodoM_wps_no_homologado_log (id_union, cod_empleado, f_soldado, proceso_soldadura, f_crear) VALUES (@p0, '922066', '2026-04-01', 'GTAW', NOW())", idJ5)
        Using frm As New LorneRel_NoHomologadasForm(idAsunto, "j22test")
            ' Nothing loads the unfiltered list, so both W1 and J5 may appear; J5 is picked out by
            ' cod_union.
            Llamar(frm, "CargarRevalidacion", CObj(Nothing))
            Dim dt = CType(CType(Valor(frm, "dgv"), DataGridView).DataSource, DataTable)
            ' CASADA_OTRO_WPS is expected when the stored WPS is not valid but another compatible
            ' and current WPS exists.
            Assert.Equal("CASADA_OTRO_WPS", CStr(dt.Select("cod_union = 'J5'")(0)("estado")))
            ' The summary label counts the joints in the other-WPS state; here there is one.
            Assert.Contains("otro WPS: 1 |", CType(Valor(frm, "lblResumen"), Label).Text)
        End Using
        ' Coladas: buscar el material de aporte, guardar dos vigencias (la segunda cierra la primera) y listar.
        Dim idMat = CInt(Bd.Escalar("INSERT INTO gstpr_calidad_material_base (material_base, f_number) VALUES ('ER70S-J66', '6') RETURNING id_material_base"))
        Using frm As New MaterialAporteColadaVigenciaForm(idAsunto, "j22test")
            CType(Valor(frm, "txtBuscarMaterial"), TextBox).Text = "ER70S-J66"
            ' The click handler is called with a Nothing sender and empty EventArgs; the test does
            ' not depend on the arguments.
            Llamar(frm, "BuscarMaterial", Nothing, EventArgs.Empty)
            ' A successful search writes the material id into its text box as text.
            Assert.Equal(idMat.ToString(), CType(Valor(frm, "txtIdMaterial"), TextBox).Text)
            For Each v In {("C-100", New Date(2025, 1, 1)), ("C-200", New Date(2025, 6, 1))}
                ' Saving a later start date for the same material closes the earlier entry.
                Bd.Escalar("CALL sp_colada_vigencia_guardar(@p0, @p1, @p2, @p3, 'j22test')", idAsunto, idMat, v.Item1, v.Item2)
            Next
            Llamar(frm, "RefrescarLista", Nothing, EventArgs.Empty)
            Dim dt = CType(CType(Valor(frm, "dgv"), DataGridView).DataSource, DataTable)
            ' Both entries stay listed; the first is closed, not replaced.
            Assert.Equal(2, dt.Rows.Count)
            ' C-100's end date is set to the day before C-200's start.
            Assert.Equal("2025-05-31", CDate(dt.Select("colada = 'C-100'")(0)("f_fin")).ToString("yyyy-MM-dd"))
            ' «Migrar legacy» (tras el «Sí»): la colada histórica de otro material sin vigencia entra desde 2020-01-01.
            Bd.Ejecutar("DELETE FROM gstpr_calidad_material_base_coladas_tipo_asunto WHERE id_asunto = @p0", idAsunto)
            Bd.Ejecutar("INSERT INTO gstpr_calidad_material_base_coladas_tipo_asunto (colada, id_material_base, id_asunto) VALUES ('L-1', @p1, @p0), ('L-2', @p2, @p0)", idAsunto, idMat, idMat + 100000)
            ' Migration returns 1: L-1 belongs to a material that already has entries, while L-2,
            ' of the other material id, has none and is inserted from the given start date.
            Assert.Equal(1, CInt(Bd.Escalar("CALL sp_colada_vigencia_migrar_legacy(@p0, '2020-01-01', 'j22test')", idAsunto)))
            Llamar(frm, "RefrescarLista", Nothing, EventArgs.Empty)
            ' The DataTable Select uses a # date literal to find the migrated row by its start
            ' date.
            Assert.Equal("L-2", CStr(CType(CType(Valor(frm, "dgv"), DataGridView).DataSource, DataTable).Select("f_inicio = #2020-01-01#")(0)("colada")))
            ' C2 vigente hoy y C3 guardada desde una fecha futura: «Solo vigentes» lista C2 (y L-2), no C3.
            For Each v In {("C2", Date.Today.AddMonths(-11)), ("C3", Date.Today.AddMonths(2))}
                Bd.Escalar("CALL sp_colada_vigencia_guardar(@p0, @p1, @p2, @p3, 'j22test')", idAsunto, idMat, v.Item1, v.Item2)
            Next
            CType(Valor(frm, "chkSoloVigentes"), CheckBox).Checked = True
            Llamar(frm, "RefrescarLista", Nothing, EventArgs.Empty)
            dt = CType(CType(Valor(frm, "dgv"), DataGridView).DataSource, DataTable)
            ' Only C2 and L-2 are expected as current. C-100 and C-200 are closed by the later
            ' entries of the same material, and C3 has not started yet; sorting makes the check
            ' independent of grid order.
            Assert.Equal({"C2", "L-2"}, dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("colada"))).OrderBy(Function(c) c).ToArray())
            ' es_vigente comes back as 1 for the current entry.
            Assert.Equal(1, CInt(dt.Select("colada = 'C2'")(0)("es_vigente")))
        End Using
    End Sub

    ''' <summary>Carpeta raíz del repositorio (la que contiene src/JalnoVio.vbproj), subiendo desde las pruebas.</summary>
    Private Shared Function RaizRepositorio() As String
        ' The search starts from the test assembly's base directory and moves to the parent folder
        ' until one contains src/JalnoVio.vbproj.
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(dir.FullName, "src", "JalnoVio.vbproj"))
            dir = dir.Parent
        End While
        ' If no ancestor holds the project, dir ends as Nothing and this line throws
        ' NullReferenceException.
        Return dir.FullName
    End Function

    ''' <summary>
    ''' Fase 1 de un WDUMP (TXT/CSV) como btnFase1Cargar: staging + control IDs; devuelve el id_fichero.
    ''' </summary>
    Private Shared Function CargarFase1Wdump(frm As LorneRel_ResumenImportacionForm, imp As importacion_datos_cliente, ParamArray lineas() As String) As Long
        ' Each call writes a fresh, Guid-named CSV, so two loads with the same lines differ only
        ' in name and content hash checks still apply.
        Dim ruta = Path.Combine(Path.GetTempPath(), "wdump_" & Guid.NewGuid().ToString("N") & ".csv")
        File.WriteAllLines(ruta, lineas)
        ' Runs phase 1 the way btnFase1Cargar does: the file is staged into the csv table and
        ' control IDs are computed.
        Dim r1 = Llamar(frm, "EjecutarFase1EnSegundoPlano", ruta, False, Nothing)
        ' The failure message joins the form result's message with the importer's UltimoError,
        ' since either may hold the cause.
        Assert.True(CBool(Valor(r1, "Ok")), "fase 1: " & CStr(Valor(r1, "MensajeError")) & " / " & imp.UltimoError)
        ' UltimoIdFichero is set by phase 1 and identifies the staged file for the later phase-2
        ' calls.
        Return imp.UltimoIdFichero
    End Function

    ''' <summary>
    ''' Tras la fase 1: confirmar la revisión (LorneRel_CompaneroConflictosForm.btnConfirmar antes de control IDs),
    ''' INSERT maestros, análisis de fase 2 y «2. Aplicar INSERT/UPDATE» (btnFase2AplicarDml).
    ''' </summary>
    Private Shared Sub AplicarFase2(frm As LorneRel_ResumenImportacionForm, imp As importacion_datos_cliente, idFichero As Long)
        ' The revision must be confirmed before masters are inserted; the next two asserts require
        ' no error and zero blocking conflicts for this file.
        imp.ConfirmarDecisionesConflictosImportacion(idFichero, Nothing, True)
        Assert.True(String.IsNullOrEmpty(imp.UltimoError), "confirmar: " & imp.UltimoError)
        Assert.Equal(0, imp.ContarConflictosBloqueantesImportacion(idFichero))
        ' Inserting masters creates missing isometrics, spools, joints or other catalogue rows
        ' from the staging keys.
        Assert.True(imp.EjecutarControlIdsInsertMaestrosPorAsunto(idFichero, False, Nothing, Nothing), "INSERT maestros: " & imp.UltimoError)
        ' The analysis runs on the form and leaves its row plans in the private _planes field,
        ' read on the next line.
        Dim r2 = Llamar(frm, "EjecutarAnalisisFase2EnSegundoPlano", CObj(Nothing))
        Assert.True(CBool(Valor(r2, "Ok")), "fase 2: " & CStr(Valor(r2, "MensajeError")))
        Dim planes = CType(Valor(frm, "_planes"), List(Of LorneRelPlanFilaImportacion))
        ' Executes the plans as INSERT and UPDATE statements for the file; false means failure,
        ' with the reason in UltimoError.
        Assert.True(imp.EjecutarPlanesImportacionDml(planes, Nothing, Nothing, Nothing, idFichero), "DML: " & imp.UltimoError)
    End Sub

    ''' <summary>
    ''' Semicolon-separated header of the WDUMP columns that the type-1 dictionary and the Weld Date
    ''' row map.
    ''' </summary>
    Private Const CabeceraWdump = "ISO Number;Spool No.;Weld No.;Weld Type;Dia inch;Weld Date"

    ''' <summary>
    ''' Returns the weld date as yyyy-MM-dd text for a joint code in the asunto, ignoring production
    ''' rows marked with f_eliminar, so it can be compared with plain strings.
    ''' </summary>
    Private Shared Function FechaSoldado(idAsunto As Integer, union As String) As String
        Return CStr(Bd.Escalar("SELECT DATE_FORMAT(p.fecha_soldado, '%Y-%m-%d') FROM gstpr_wm_datos_produccion_union p " &
            "JOIN gstpr_wm_uniones u ON u.id_union = p.id_union JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
            "WHERE i.id_asunto = @p0 AND u.cod_union = @p1 AND p.f_eliminar IS NULL", idAsunto, union))
    End Function

    <Fact>
    Public Sub J60_Importar_WDUMP_staging_y_DML()
        PrepararImportacion(AsuntoPrueba, "J60TEST")
        Dim imp = NuevoImportador(AsuntoPrueba)
        Using frm As New LorneRel_ResumenImportacionForm(imp)
            ' Abrir la ventana (Load) como desde el raíl: el botón de la fase 1 queda activo.
            frm.Show()
            Application.DoEvents()
            Assert.True(CType(Valor(frm, "btnFase1Cargar"), Button).Enabled)
            ' Con el overlay «Procesando…» de la fase 1 a la vista, la revisión modal que se abre no queda debajo.
            UiWait.Install()
            UiWait.Begin("Procesando…", frm, 1)
            ' Polls every 50 ms for up to five seconds until a wait overlay form appears among the
            ' open forms.
            Dim limite = Date.Now.AddSeconds(5)
            Do Until Application.OpenForms.OfType(Of DodoWaitOverlay)().Any() OrElse Date.Now > limite
                Application.DoEvents() : Threading.Thread.Sleep(50)
            Loop
            Dim tapada As Boolean = True
            ' After 1.5 seconds the timer records whether any overlay is still open, then sets OK
            ' on each modal form in OpenForms.
            Dim t As New Timer With {.Interval = 1500}
            AddHandler t.Tick, Sub()
                                   t.Stop()
                                   tapada = Application.OpenForms.OfType(Of DodoWaitOverlay)().Any()
                                   For Each m In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList() : m.DialogResult = DialogResult.OK : Next
                               End Sub
            t.Start()
            ' Blocks until the modal is dismissed; by then the timer has captured whether the
            ' overlay was still open.
            MessageBox.Show(frm, "Revise diferencias fichero vs BD")
            ' The overlay must have closed once the modal opened, so the revision is not hidden
            ' under it.
            Assert.False(tapada)
            UiWait.End()
            ' W2 has an empty Weld Date field, so phase 1 must accept a blank date.
            Dim idFichero = CargarFase1Wdump(frm, imp, CabeceraWdump, "J60-ISO-1;SP01;W1;BW;2;01-Mar-2025", "J60-ISO-1;SP01;W2;SW;1;")
            ' Both file rows land in staging under the file id.
            Assert.Equal(2L, CLng(Bd.Escalar("SELECT COUNT(*) FROM DodoM_import_j60test_wdump_csv WHERE id_fichero = @p0", idFichero)))
            ' After phase 1, master inserts are still pending until AplicarFase2 runs them.
            Assert.True(imp.InsertMaestrosControlIdsPendiente)
            AplicarFase2(frm, imp, idFichero)
            ' El diccionario gana la fecha «Bolt Date» con la tabla de carga ya creada; el WDUMP siguiente no la trae.
            Bd.Ejecutar("INSERT INTO dodoM_import_diccionario (campo, id_asunto, id_tipo_fichero, is_importable, is_fecha, tipo_dato, formato, " &
                        "tabla_origen, col_or_lectura, col_or_id, campo_tabla_ids, tabla_destino, col_dt_lectura, col_dt_id_aux1, col_or_id_aux1) " &
                        "VALUES ('Bolt Date', @p0, 1, 1, 1, 'FECHA', 'dd-MMM-yyyy', 'gstpr_wm_datos_produccion_union', 'fecha_apriete', 'fecha_apriete', " &
                        "'fecha_apriete', 'gstpr_wm_datos_produccion_union', 'fecha_apriete', 'id_union', 'id_union')", AsuntoPrueba)
            ' Unión soldada el 5 de marzo, con día y mes de una cifra (día antes que mes).
            AplicarFase2(frm, imp, CargarFase1Wdump(frm, imp, CabeceraWdump, "J60-ISO-2;SP01;W4;BW;2;5/3/2025"))
            ' Informe END (catálogo sin auxiliar, sin clave única en el maestro): dos filas con el mismo informe crean un solo maestro.
            Bd.Ejecutar("DELETE FROM gstpr_wm_end_informes WHERE id_asunto = @p0 AND cod_end_informe = 'RX-J60'", AsuntoPrueba)
            ' Order 4 puts NDT Report after ISO, spool and joint; with no aux columns, the report
            ' is matched by its code alone.
            Bd.Ejecutar("INSERT INTO dodoM_import_diccionario (campo, id_asunto, id_tipo_fichero, is_importable, is_principal, orden_resolucion, tabla_origen, col_or_lectura, col_or_id, campo_tabla_ids) " &
                        "VALUES ('NDT Report', @p0, 1, 1, 0, 4, 'gstpr_wm_end_informes', 'cod_end_informe', 'id_end_informe', 'id_end_informe')", AsuntoPrueba)
            ' Both rows carry the same report code, and the header gains an NDT Report column.
            AplicarFase2(frm, imp, CargarFase1Wdump(frm, imp, CabeceraWdump & ";NDT Report", "J60-ISO-2;SP01;W5;BW;2;;RX-J60", "J60-ISO-2;SP01;W6;BW;2;;RX-J60"))
            ' Only one report master is created for the two rows.
            Assert.Equal(1L, CLng(Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_end_informes WHERE id_asunto = @p0 AND cod_end_informe = 'RX-J60'", AsuntoPrueba)))
            ' «1b. (Opcional) Excel WDUMP»: la hoja WDUMP del libro pasa por la misma fase 1.
            Dim xlsx = Path.Combine(Path.GetTempPath(), "j60_" & Guid.NewGuid().ToString("N") & ".xlsx")
            ' The sheet must be called WDUMP for the Excel branch to read it.
            EscribirXlsxHoja(xlsx, "WDUMP", New String()() {CabeceraWdump.Split(";"c), New String() {"J60-ISO-1", "SP01", "W3", "BW", "2", "02-Mar-2025"}})
            ' Same arguments as the CSV phase 1, so the sheet flows through the same staging.
            Dim rx = Llamar(frm, "EjecutarFase1ExcelEnSegundoPlano", xlsx, False, Nothing)
            Assert.True(CBool(Valor(rx, "Ok")), "Excel: " & CStr(Valor(rx, "MensajeError")))
            ' Header "Weld No." becomes column Weld_No in staging.
            Assert.Equal("W3", CStr(Bd.Escalar("SELECT Weld_No FROM DodoM_import_j60test_wdump_csv WHERE id_fichero = @p0", imp.UltimoIdFichero)))
            ' Una celda con salto de línea (Weld Type «BW» + nota): la fila de la hoja sigue siendo una sola fila de staging.
            EscribirXlsxHoja(xlsx, "WDUMP", New String()() {CabeceraWdump.Split(";"c), New String() {"J60-ISO-1", "SP01", "W5", "BW" & vbLf & "nota", "2", "03-Mar-2025"}})
            ' Rewrites the workbook with a line break inside Weld Type, then reruns the Excel
            ' phase 1.
            Assert.True(CBool(Valor(Llamar(frm, "EjecutarFase1ExcelEnSegundoPlano", xlsx, False, Nothing), "Ok")))
            ' GROUP_CONCAT with IFNULL would read as the date followed by ",-" if the break had
            ' split the row in two, so one value proves a single staging row.
            Assert.Equal("2025-03-03", CStr(Bd.Escalar("SELECT GROUP_CONCAT(IFNULL(Weld_Date, '-')) FROM DodoM_import_j60test_wdump_csv WHERE id_fichero = @p0", imp.UltimoIdFichero)))
            ' SDUMP (combo en SDUMP): la fecha ERECTED del spool llega a sus fechas de etapa.
            imp.CodTipoFicheroImportacion = "SDUMP"
            ' Una fila FECHA_ETAPA del diccionario WDUMP con el mismo campo no se aplica al SDUMP.
            Bd.Ejecutar("INSERT INTO dodoM_import_diccionario (campo, id_asunto, id_tipo_fichero, is_importable, modo_dml, tabla_destino, col_dt_id, " &
                        "col_dt_id_aux1, col_dt_id_aux2, id_etapa_destino) VALUES ('ERECTED', @p0, 1, 1, 'FECHA_ETAPA', 'DodoM_tramos_fechas_datos', " &
                        "'f_etapa', 'id_tramo', 'id_etapa_produccion', 16)", AsuntoPrueba)
            ' The SDUMP header holds only ISO, spool and ERECTED; ERECTED maps through the type-2
            ' dictionary row to stage 15.
            AplicarFase2(frm, imp, CargarFase1Wdump(frm, imp, "ISO Number;Spool No.;ERECTED", "J60-ISO-1;SP01;10-Mar-2025"))
        End Using
        ' Isométrica, spool y uniones creados desde el fichero, y la fecha de soldadura escrita por el DML.
        Assert.Equal(2L, CLng(Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_uniones u JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo " &
                                         "JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico WHERE i.id_asunto = @p0 AND i.cod_isometrico = 'J60-ISO-1' AND t.cod_tramo = 'SP01'", AsuntoPrueba)))
        ' W1 keeps the date from the first WDUMP.
        Assert.Equal("2025-03-01", FechaSoldado(AsuntoPrueba, "W1"))
        ' A day-first short date is read as the fifth of March.
        Assert.Equal("2025-03-05", FechaSoldado(AsuntoPrueba, "W4"))
        ' The SDUMP ERECTED date lands as stage 15 for the spool.
        Assert.Equal("2025-03-10", CStr(Bd.Escalar("SELECT DATE_FORMAT(f.f_etapa, '%Y-%m-%d') FROM DodoM_tramos_fechas_datos f JOIN gstpr_wm_tramos t ON t.id_tramo = f.id_tramo " &
            "JOIN gstpr_wm_isometricos i ON i.id_isometrico = t.id_isometrico WHERE i.id_asunto = @p0 AND f.id_etapa_produccion = 15 AND f.f_eliminar IS NULL", AsuntoPrueba)))
        ' No stage-16 row is written, so the type-1 FECHA_ETAPA entry was ignored for the SDUMP.
        Assert.Equal(0L, CLng(Bd.Escalar("SELECT COUNT(*) FROM DodoM_tramos_fechas_datos f JOIN gstpr_wm_tramos t ON t.id_tramo = f.id_tramo " &
            "JOIN gstpr_wm_isometricos i ON i.id_isometrico = t.id_isometrico WHERE i.id_asunto = @p0 AND f.id_etapa_produccion = 16", AsuntoPrueba)))
    End Sub

    <Fact>
    Public Sub J61_Conflictos_importacion_y_revision()
        Const idAsunto = 922061
        PrepararImportacion(idAsunto, "J61TEST")
        Dim imp = NuevoImportador(idAsunto)
        Using frm As New LorneRel_ResumenImportacionForm(imp)
            ' The first WDUMP creates W1 with its weld date, giving a database value for the
            ' second file to differ from.
            AplicarFase2(frm, imp, CargarFase1Wdump(frm, imp, CabeceraWdump, "J61-ISO-1;SP01;W1;BW;2;01-Mar-2025"))
            ' El cliente devuelve otra fecha de soldadura para W1 en el WDUMP siguiente.
            Dim id2 = CargarFase1Wdump(frm, imp, CabeceraWdump, "J61-ISO-1;SP01;W1;BW;2;05-Mar-2025")
            ' LorneRel_CompaneroConflictosForm: «Detectar», revisar la fila y elegir «gana fichero», exportar el script.
            Assert.Equal(1, imp.DetectarConflictosImportacion(id2, Nothing))
            Dim conf = imp.ListarConflictosImportacion(id2, True).Rows(0)
            Assert.Equal("VALORES_DISTINTOS", CStr(conf("tipo_conflicto")))
            Assert.Equal("fecha_soldado", CStr(conf("columna_destino")))
            ' The default suggestion keeps the database value; the operator overrides it on the
            ' next line.
            Assert.Equal("GANA_BD", CStr(conf("sugerencia")))
            Assert.True(imp.GuardarDecisionConflictoImportacion(CLng(conf("id_conflicto")), "FICHERO"))
            Dim script = Path.Combine(Path.GetTempPath(), "j61_conflictos_" & Guid.NewGuid().ToString("N") & ".sql")
            ' The export writes one statement to the script file and returns 1.
            Assert.Equal(1, imp.ExportarScriptConflictosCompanero(id2, script))
            Assert.Contains("SET `fecha_soldado`='2025-03-05'", File.ReadAllText(script))
            ' Confirmar y aplicar: la decisión del operador deja pasar el valor del fichero.
            AplicarFase2(frm, imp, id2)
            Assert.Equal("2025-03-05", FechaSoldado(idAsunto, "W1"))
            ' «Ver conciliación control IDs» y «Auditoría BD vs fichero» sobre el fichero aplicado.
            Dim conciliacion = imp.ObtenerConciliacionControlIds(id2)
            Assert.True(String.IsNullOrEmpty(imp.UltimoError), imp.UltimoError)
            ' The reconciliation lists the ISO with zero unmatched revisions.
            Assert.Equal("J61-ISO-1", CStr(conciliacion.Rows(0)("num_iso_codigo")))
            Assert.Equal(0, CInt(conciliacion.Rows(0)("rev_sin_casar")))
            ' «Resolver conflictos temporales»: con BD sin cambios posteriores al fichero no queda ninguno.
            Dim temporales = imp.DetectarConflictosTemporalesPorCampo(id2, CType(Valor(frm, "_planes"), List(Of LorneRelPlanFilaImportacion)))
            Assert.True(String.IsNullOrEmpty(imp.UltimoError), imp.UltimoError)
            ' A Nothing result counts as zero conflicts.
            Assert.Equal(0, If(temporales Is Nothing, 0, temporales.Rows.Count))
            Dim auditoria = imp.AuditarClavesBdVsFichero(id2, Nothing, True, True, 5000)
            Assert.True(String.IsNullOrEmpty(imp.UltimoError), imp.UltimoError)
            Assert.NotNull(auditoria)
            ' Fecha en BD distinta de la del fichero (gana BD): el operador elige «Excel» en la revisión de fase 2,
            ' la revisión se reconstruye con sus decisiones y el UPDATE sigue en el plan.
            Dim id5 = CargarFase1Wdump(frm, imp, CabeceraWdump, "J61-ISO-1;SP01;W1;BW;2;07-Mar-2025")
            Assert.True(imp.EjecutarControlIdsInsertMaestrosPorAsunto(id5, False, Nothing, Nothing), imp.UltimoError)
            Assert.True(CBool(Valor(Llamar(frm, "EjecutarAnalisisFase2EnSegundoPlano", CObj(Nothing)), "Ok")))
            Dim planes5 = CType(Valor(frm, "_planes"), List(Of LorneRelPlanFilaImportacion))
            Dim rev5 = imp.ListarRevisionDmlFase2DesdePlanes(id5, planes5, Nothing)
            ' The revision id is taken from the row for column fecha_soldado, and the EXCEL
            ' decision keeps the file's value.
            Assert.True(imp.GuardarDecisionRevisionDmlFase2(rev5, CStr(rev5.Select("columna_destino = 'fecha_soldado'")(0)("id_revision")), "EXCEL"))
            ' Passing the previous table rebuilds the revision while keeping the decisions saved
            ' in it.
            rev5 = imp.ListarRevisionDmlFase2DesdePlanes(id5, planes5, rev5)
            ' Writes the decisions into the plans, so the UPDATE stays in them.
            imp.AplicarDecisionesRevisionDmlFase2EnPlanes(planes5, rev5)
            Assert.True(imp.EjecutarPlanesImportacionDml(planes5, Nothing, Nothing, Nothing, id5), imp.UltimoError)
            Assert.Equal("2025-03-07", FechaSoldado(idAsunto, "W1"))
            ' Un ISO con barra invertida solo en el fichero: el INSERT sugerido, ejecutado en MariaDB, guarda el código tal cual.
            Dim idBarra = CargarFase1Wdump(frm, imp, CabeceraWdump, "J61-ISO\9;SP01;W1;BW;2;")
            Dim sugerida = imp.AuditarClavesBdVsFichero(idBarra, Nothing, False, True, 5000).Rows.Cast(Of DataRow)().
                First(Function(r) CStr(r("valor_clave")) = "J61-ISO\9" AndAlso CStr(r("tabla_destino")) = "gstpr_wm_isometricos")
            ' Both spellings are removed, with and without the backslash, to cover a backslash
            ' read as an escape.
            Bd.Ejecutar("DELETE FROM gstpr_wm_isometricos WHERE id_asunto IS NULL AND cod_isometrico IN (@p0, 'J61-ISO9')", "J61-ISO\9")
            ' Runs the suggested SQL exactly as generated.
            Bd.Ejecutar(CStr(sugerida("sql_insert_valor_nuevo")))
            Assert.Equal("J61-ISO\9", CStr(Bd.Escalar("SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE id_asunto IS NULL AND cod_isometrico IN (@p0, 'J61-ISO9')", "J61-ISO\9")))
            Bd.Ejecutar("DELETE FROM gstpr_wm_isometricos WHERE id_asunto IS NULL AND cod_isometrico IN (@p0, 'J61-ISO9')", "J61-ISO\9")
            ' W1 sin fecha en BD y un WDUMP que la trae, decidido «gana BD»: la revisión de fase 2 no lista ese UPDATE.
            Bd.Ejecutar("UPDATE gstpr_wm_datos_produccion_union SET fecha_soldado = NULL WHERE id_union = @p0", CInt(conf("id_union")))
            Dim id3 = CargarFase1Wdump(frm, imp, CabeceraWdump, "J61-ISO-1;SP01;W1;BW;2;09-Mar-2025")
            Assert.Equal(1, imp.DetectarConflictosImportacion(id3, Nothing))
            ' This time the BD decision keeps the empty database value.
            Assert.True(imp.GuardarDecisionConflictoImportacion(CLng(imp.ListarConflictosImportacion(id3, True).Rows(0)("id_conflicto")), "BD"))
            Assert.True(imp.EjecutarControlIdsInsertMaestrosPorAsunto(id3, False, Nothing, Nothing), imp.UltimoError)
            Assert.True(CBool(Valor(Llamar(frm, "EjecutarAnalisisFase2EnSegundoPlano", CObj(Nothing)), "Ok")))
            ' Ni la revisión que se abre sola tras el análisis (RevisarConflictosTrasAnalisisFase2), con su misma lista.
            Dim lista As DataTable = Nothing
            ' lista is filled by reference, the way the automatic revision after the analysis
            ' fills it.
            imp.DetectarActualizarDiferenciasPreInsert(id3, 0, lista, Nothing, "", CType(Valor(frm, "_planes"), List(Of LorneRelPlanFilaImportacion)))
            ' Zero pending rows: the BD decision removes the UPDATE from the revision.
            Assert.Equal(0, imp.ContarRevisionDmlFase2Pendiente(lista))
            ' «2. Aplicar» sin operaciones DML: la conexión vuelve a cerrarse sola por inactividad.
            Assert.True(imp.EjecutarPlanesImportacionDml(CType(Valor(frm, "_planes"), List(Of LorneRelPlanFilaImportacion)), Nothing, Nothing, Nothing, id3), imp.UltimoError)
            ' Reads the private auto-close suspension depth through the importer's _cnx; zero
            ' means suspension was released.
            Assert.Equal(0, CInt(Valor(Valor(imp, "_cnx"), "_profundidadSuspensionAutoCierre")))
            Dim revision As String = ""
            ' The callback reads the revision's status label, then cancels the form.
            Using New Dialogos(New List(Of String), DialogResult.OK, Function(f)
                                                                         revision = CType(Valor(f, "lblEstado"), Label).Text
                                                                         f.DialogResult = DialogResult.Cancel
                                                                         Return True
                                                                     End Function)
                ' The button handler is called with the form as sender.
                Llamar(frm, "btnCompaneroConflictos_Click", frm, EventArgs.Empty)
            End Using
            ' The status text counts zero INSERT and zero UPDATE.
            Assert.StartsWith("DML a ejecutar: 0 INSERT, 0 UPDATE", revision)
            ' Revisión tras la fase 1 de un fichero sin diferencias guardadas: se puede confirmar y seguir.
            Dim id4 = CargarFase1Wdump(frm, imp, CabeceraWdump, "J61-ISO-1;SP01;W1;BW;2;09-Mar-2025")
            Using New Dialogos(New List(Of String), DialogResult.OK, Function(f)
                                                                         ' Clicks confirm, and cancels only if the form is
                                                                         ' still visible.
                                                                         CType(Valor(f, "btnConfirmar"), Button).PerformClick()
                                                                         If f.Visible Then f.DialogResult = DialogResult.Cancel
                                                                         Return True
                                                                     End Function)
                ' Returns True when the revision can be confirmed and phase 2 can go on.
                Assert.True(LorneRel_CompaneroConflictosForm.MostrarTrasStagingFase1(imp, id4, frm))
            End Using
        End Using
    End Sub

    ' ------------------------------------------------------------------ reglas de la importación (J60/J61)

    <Fact>
    Public Sub Reglas_importacion_cabecera_y_tipo_de_fichero()
        ' Each header set is enough to infer its type: Weld No. gives WDUMP, ERECTED gives SDUMP,
        ' BT No. with Commissioning Package gives FJDUMP.
        Assert.Equal("WDUMP", importacion_datos_cliente.InferirCodTipoFicheroDesdeCabecera({"ISO Number", "Spool No.", "Weld No."}))
        Assert.Equal("SDUMP", importacion_datos_cliente.InferirCodTipoFicheroDesdeCabecera({"ISO Number", "Spool No.", "ERECTED"}))
        Assert.Equal("FJDUMP", importacion_datos_cliente.InferirCodTipoFicheroDesdeCabecera({"Commissioning Package", "BT No.", "Joint Date"}))
        ' An ISO-only header infers nothing and returns an empty string.
        Assert.Equal("", importacion_datos_cliente.InferirCodTipoFicheroDesdeCabecera({"ISO Number"}))
        PrepararAsunto(922067, "J67REGLAS")
        Dim imp = NuevoImportador(922067)
        Dim ruta = Path.Combine(Path.GetTempPath(), "reglas_" & Guid.NewGuid().ToString("N") & ".csv")
        ' La cabecera debe casar con el tipo activo del combo; un fichero sin filas tampoco pasa.
        For Each caso In {("WDUMP", {"ISO Number;Spool No.;ERECTED", "I1;S1;01-Jan-2025"}, "faltan columnas obligatorias en cabecera: Weld No."),
                          ("SDUMP", {"ISO Number;Spool No.;Weld No.", "I1;S1;W1"}, "Probable fichero WDUMP"),
                          ("FJDUMP", {"Commissioning Package;BT No.;Weld No.", "C1;B1;W1"}, "Cambie el combo a WDUMP"),
                          ("WDUMP", {"ISO Number;Spool No.;Weld No."}, "al menos cabecera y una fila")}
            imp.CodTipoFicheroImportacion = caso.Item1
            File.WriteAllLines(ruta, caso.Item2)
            ' The check runs before anything is stored, so each case returns False.
            Assert.False(imp.ProcesarFicheroCompleto(ruta))
            Assert.Contains(caso.Item3, imp.UltimoError)
        Next
        ' A missing path fails with its own message.
        Assert.False(imp.ProcesarFicheroCompleto(ruta & ".no"))
        Assert.StartsWith("No existe el fichero", imp.UltimoError)
        ' No registry row is left behind by any rejected file.
        Assert.Equal(0L, CLng(Bd.Escalar("SELECT COUNT(*) FROM dodoM_import_ficheros WHERE id_asunto = 922067")))
    End Sub

    <Fact>
    Public Sub Reglas_importacion_mismo_fichero_y_solo_generar_sql()
        Const idAsunto = 922068
        PrepararImportacion(idAsunto, "J68REGLAS")
        Dim lineas = {CabeceraWdump, "J68-ISO-1;SP01;W1;BW;2;01-Mar-2025"}
        Dim imp = NuevoImportador(idAsunto)
        ' «Solo generar SQL»: la fase 1 deja el staging y el SQL de control IDs, sin análisis ni maestros.
        imp.SoloGenerarSqlControlIdsTrasFase1 = True
        Using frm As New LorneRel_ResumenImportacionForm(imp)
            Dim ruta = Path.Combine(Path.GetTempPath(), "j68_" & Guid.NewGuid().ToString("N") & ".csv")
            File.WriteAllLines(ruta, lineas)
            Dim r1 = Llamar(frm, "EjecutarFase1EnSegundoPlano", ruta, False, Nothing)
            Assert.True(CBool(Valor(r1, "Ok")), CStr(Valor(r1, "MensajeError")))
            ' OmitirFase2 tells the form to skip phase 2.
            Assert.True(CBool(Valor(r1, "OmitirFase2")))
            ' The generated SQL is an INSERT IGNORE into the asunto's ids table.
            Assert.Contains("INSERT IGNORE INTO `DodoM_import_j68reglas_wdump_ids`", imp.UltimoSqlControlIdsGenerado)
            ' No isometric was created, since masters were not inserted.
            Assert.Equal(0L, CLng(Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_isometricos WHERE id_asunto = @p0", idAsunto)))
            Dim idFichero = imp.UltimoIdFichero
            ' El mismo contenido con otro nombre se reconoce por hash y reutiliza el id_fichero.
            Dim copia = Path.Combine(Path.GetTempPath(), "j68_copia_" & Guid.NewGuid().ToString("N") & ".csv")
            File.WriteAllLines(copia, lineas)
            imp.SoloGenerarSqlControlIdsTrasFase1 = False
            ' The flag is reset before running the copy, which has the same content under another
            ' name.
            Assert.True(CBool(Valor(Llamar(frm, "EjecutarFase1EnSegundoPlano", copia, False, Nothing), "Ok")), imp.UltimoError)
            ' Same hash gives the same id_fichero.
            Assert.Equal(idFichero, imp.UltimoIdFichero)
            ' The registry still holds one file for the asunto.
            Assert.Equal(1L, CLng(Bd.Escalar("SELECT COUNT(*) FROM dodoM_import_ficheros WHERE id_asunto = @p0", idAsunto)))
        End Using
    End Sub

    ' ------------------------------------------------------------------ reglas de los ficheros de cliente (J62–J66)

    <Fact>
    Public Sub Reglas_produccion_cliente_sin_wdump_dwir_y_atrasada()
        Const idAsunto = 922069
        PrepararAsunto(idAsunto, "J69REGLAS")
        Bd.Ejecutar("DELETE l, d FROM DodoM_cliente_uniones_envio_lote l LEFT JOIN DodoM_cliente_uniones_envio_det d ON d.id_envio_lote = l.id_envio_lote WHERE l.id_asunto = @p0", idAsunto)
        Bd.Ejecutar("DELETE FROM gstpr_wm_isometricos WHERE id_asunto = @p0", idAsunto)
        Bd.Ejecutar("DELETE FROM dodoM_import_ficheros WHERE id_asunto = @p0", idAsunto)
        Dim fecha As New Date(2025, 4, 8)
        ' W1 and W3 are welded on the day; W2 three days earlier.
        Dim idW1 = CrearUnionSoldada(idAsunto, "J69-ISO-1", "SP01", "W1", fecha)
        Dim idAtrasada = CrearUnionSoldada(idAsunto, "J69-ISO-1", "SP01", "W2", fecha.AddDays(-3))
        CrearUnionSoldada(idAsunto, "J69-ISO-1", "SP01", "W3", fecha)
        ' W2's f_crear is set to the day, marking it as captured that day though welded before.
        Bd.Ejecutar("UPDATE gstpr_wm_datos_produccion_union SET f_crear = @p1 WHERE id_union = @p0", idAtrasada, fecha)
        ' Último WDUMP descargado: trae W1 y W2, no W3 (creada después en LorneRel).
        Dim idWdump = CLng(Bd.Escalar("INSERT INTO dodoM_import_ficheros (id_tipo_fichero, id_asunto, f_crear) VALUES (1, @p0, NOW()) RETURNING id_fichero_csv", idAsunto))
        Bd.Ejecutar("DROP TABLE IF EXISTS DodoM_import_j69reglas_wdump_ids")
        Bd.Ejecutar("DROP TABLE IF EXISTS DodoM_import_j69reglas_wdump_csv")
        Bd.Ejecutar("CREATE TABLE DodoM_import_j69reglas_wdump_csv (id_desglose_csv BIGINT PRIMARY KEY, id_fichero BIGINT)")
        Bd.Ejecutar("CREATE TABLE DodoM_import_j69reglas_wdump_ids (id_desglose_csv BIGINT PRIMARY KEY, id_union INT)")
        ' Both staging rows point to that file; W3 has no row.
        Bd.Ejecutar("INSERT INTO DodoM_import_j69reglas_wdump_csv VALUES (1, @p0), (2, @p0)", idWdump)
        Bd.Ejecutar("INSERT INTO DodoM_import_j69reglas_wdump_ids VALUES (1, @p0), (2, @p1)", idW1, idAtrasada)
        Using frm As New LorneRel_ResumenImportacionForm(NuevoImportador(idAsunto))
            Dim primero = Llamar(frm, "EjecutarDatasetProduccionClientePorFecha", fecha, True, True, False, CType(fecha, Date?))
            Dim ds = CType(Llamar(frm, "ObtenerTablaDatasetEnvioCliente", Valor(primero, "Tablas")), DataTable)
            ' La unión que no está en el WDUMP solo sale si se incluye, y entonces sin el aviso; las fechas NA quedan vacías.
            Dim sinIncluir = CType(Llamar(frm, "ConstruirDatasetExportableProduccion", ds, True, False), DataTable)
            Assert.Equal({"W1"}, sinIncluir.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Weld No."))).ToArray())
            Dim incluidas = CType(Llamar(frm, "ConstruirDatasetExportableProduccion", ds, True, True), DataTable)
            ' When included, W3 carries the warnings for missing welder and WPS, joined with " |
            ' ".
            Assert.Equal("Sin soldador | Sin WPS", CStr(incluidas.Select("[Weld No.] = 'W3'")(0)("Error")))
            ' Cutting Date on the first row is null rather than an NA text.
            Assert.True(incluidas.Rows(0).IsNull("Cutting Date"))
            ' DWIR: el mismo día se reutiliza.
            Dim segundo = Llamar(frm, "EjecutarDatasetProduccionClientePorFecha", fecha, False, True, False, CType(fecha, Date?))
            Assert.Equal("VT-SELRIRA-0001", CStr(Valor(primero, "DwirPropuesto")))
            Assert.Equal(CStr(Valor(primero, "DwirPropuesto")), CStr(Valor(segundo, "DwirPropuesto")))
            ' Atrasada: lo soldado antes, capturado ese día y nunca enviado; una vez enviado ya no sale.
            For i = 1 To 2
                ' The last True asks for late joints: the first run returns W2; once sent, the
                ' second returns nothing.
                Dim atrasada = Llamar(frm, "EjecutarDatasetProduccionClientePorFecha", fecha, True, True, True, CType(fecha, Date?))
                Dim filas = CType(Llamar(frm, "ObtenerTablaDatasetEnvioCliente", Valor(atrasada, "Tablas")), DataTable).Rows
                Assert.Equal(If(i = 1, 1, 0), filas.Count)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Reglas_spools_y_bridadas_frente_al_ultimo_dump_no_devueltos_y_ambiguos()
        Const idAsunto = 922070
        ' The full import preparation is used because the dumps below go through
        ' ProcessFicheroCompleto and need the dictionary.
        PrepararImportacion(idAsunto, "J70REGLAS")
        Bd.Ejecutar("DELETE FROM DodoM_cliente_spools_envio_lote WHERE id_asunto = @p0", idAsunto)
        Dim idBt1 = CrearUnionSoldada(idAsunto, "J70-ISO-1", "SP01", "BT1", DBNull.Value)
        Dim idBt2 = CrearUnionSoldada(idAsunto, "J70-ISO-2", "SP01", "BT2", DBNull.Value)
        ' Ambos spools con WELDED BOLT (etapa 19) y ambas bridas apretadas en BD.
        Bd.Ejecutar("INSERT INTO DodoM_tramos_fechas_datos (id_tramo, id_etapa_produccion, f_etapa, f_crear) " &
                    "SELECT id_tramo, 19, '2025-05-02', NOW() FROM gstpr_wm_uniones WHERE id_union IN (@p0, @p1)", idBt1, idBt2)
        Bd.Ejecutar("UPDATE gstpr_wm_datos_produccion_union SET fecha_apriete = '2025-06-03' WHERE id_union IN (@p0, @p1)", idBt1, idBt2)
        Dim imp = NuevoImportador(idAsunto)
        Using frm As New LorneRel_ResumenImportacionForm(imp)
            ' Último SDUMP: ya trae el WELDED BOLT de J70-ISO-1/SP01; último FJDUMP: ya trae el Joint Date de BT1.
            Dim ruta = Path.Combine(Path.GetTempPath(), "j70_" & Guid.NewGuid().ToString("N") & ".csv")
            ' Each dump is processed with its own combo type; FJDUMP runs last.
            For Each d In {("SDUMP", {"ISO Number;Spool No.;WELDED BOLT", "J70-ISO-1;SP01;02-May-2025"}),
                           ("FJDUMP", {"Commissioning Package;ISO Number;BT No.;Joint Date", "CP1;J70-ISO-1;BT1;03-Jun-2025"})}
                imp.CodTipoFicheroImportacion = d.Item1
                File.WriteAllLines(ruta, d.Item2)
                Assert.True(imp.ProcesarFicheroCompleto(ruta), d.Item1 & ": " & imp.UltimoError)
            Next
            Dim sol = Llamar(frm, "EjecutarSolicitudSpoolsCliente", Date.Today, True)
            Dim dt = CType(Llamar(frm, "ObtenerTablaSolicitudSpools", Valor(sol, "Tablas")), DataTable)
            ' Only J70-ISO-2 is requested, with reason not in the last SDUMP.
            Assert.Equal({"J70-ISO-2|NO_EN_ULTIMO_SDUMP"}, dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("ISO NUMBER")) & "|" & CStr(r("motivo_inclusion"))).ToArray())
            Dim bridadas = Llamar(frm, "CargarDatasetSolicitudBridadas")
            ' Only BT2 is requested; BT1 is already in the last FJDUMP.
            Assert.Equal({"BT2"}, CType(Valor(bridadas, "Dataset"), DataTable).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("FLANGE NO"))).ToArray())
            ' The FJDUMP compared is the last file processed.
            Assert.Equal(imp.UltimoIdFichero, CLng(Valor(bridadas, "IdFicheroFjdump")))
            ' LorneRel devuelve una plantilla Erection Progress sin el spool pedido: queda NO_DEVUELTO.
            Dim idLote = CLng(Valor(sol, "IdEnvioLoteSpool"))
            ' The .xlsx template path is derived from the CSV path and reused below.
            Dim xlsx = Path.ChangeExtension(ruta, ".xlsx")
            ' The returned template holds only an unrequested spool.
            EscribirXlsx(xlsx, {"ISO Number", "Spool No.", "WELDED BOLT"}, {"J70-ISO-9", "SP09", ""})
            Dim analisis = Llamar(frm, "AnalizarPlantillaErectionProgress", xlsx, Llamar(frm, "CargarFechasSpoolsExportBd"), Llamar(frm, "CargarDetalleLoteSpools", idLote), idLote)
            ' The requested spool is missing, so it counts as not returned.
            Assert.Equal(1, CInt(Valor(analisis, "TotalNoDevueltos")))
            Assert.Equal("NO_DEVUELTO", CStr(Bd.Escalar("SELECT estado_reconciliacion FROM DodoM_cliente_spools_envio_det WHERE id_envio_lote_spool = @p0", idLote)))
            ' Una plantilla sin columnas ERECTED / WELDED BOLT se rechaza antes de tocar el lote.
            EscribirXlsx(xlsx, {"ISO Number", "Spool No.", "PAINTED"}, {"J70-ISO-2", "SP01", ""})
            ' Dates and detail are Nothing: the template is rejected before they are needed.
            Dim exEp = Assert.ThrowsAny(Of Exception)(Sub() Llamar(frm, "AnalizarPlantillaErectionProgress", xlsx, Nothing, Nothing, idLote))
            Assert.Contains("ERECTED / WELDED BOLT", exEp.Message)
            ' Flange Joint: sin las columnas de relleno se rechaza; una clave ISO+BT repetida en BD no se rellena.
            EscribirXlsx(xlsx, {"Iso Number", "BT No.", "JOINT DATE"}, {"J70-ISO-1", "BT1", ""})
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Llamar(frm, "ValidarColumnasRellenoFlangeJoint", FlangeJointXlsxReader.LeerPlantilla(xlsx)))
            Assert.Contains("JOINTER", ex.Message)
            ' A second J70-ISO-1 isometric with BT1 makes the ISO plus BT key repeat in the
            ' database.
            Dim repetida = CrearUnionSoldada(idAsunto, "J70-ISO-1", "SP02", "BT1", DBNull.Value)
            Bd.Ejecutar("UPDATE gstpr_wm_datos_produccion_union SET fecha_apriete = '2025-06-03' WHERE id_union = @p0", repetida)
            EscribirXlsx(xlsx, {"Iso Number", "BT No.", "JOINT DATE", "REPORT NBR", "JOINTER", "TAG NBR", "TIGHTENING TOOL ID"}, {"J70-ISO-1", "BT1", "", "", "", "", ""})
            Dim claves = Llamar(frm, "ConstruirDiccionarioRellenoBridadas", Llamar(frm, "CargarDatasetRellenoBridadas"))
            ' The repeated key is ambiguous, so no row is written.
            Assert.Equal(0, CInt(Valor(Llamar(frm, "EscribirRellenoFlangeJoint", xlsx, FlangeJointXlsxReader.LeerPlantilla(xlsx), claves), "FilasEscritas")))
        End Using
    End Sub

    <Fact>
    Public Sub Reglas_no_homologadas_pendiente_y_resuelta_y_coladas_obligatorias()
        Const idAsunto = 922071
        PrepararAsunto(idAsunto, "J71REGLAS")
        Bd.Ejecutar("DELETE FROM DodoM_cliente_uniones_control WHERE id_asunto = @p0", idAsunto)
        Bd.Ejecutar("DELETE FROM DodoM_material_aporte_colada_vigencia WHERE id_asunto = @p0", idAsunto)
        Bd.Ejecutar("DELETE FROM gstpr_wm_isometricos WHERE id_asunto = @p0", idAsunto)
        Dim idUnion = CrearUnionSoldada(idAsunto, "J71-ISO-1", "SP01", "W1", New Date(2025, 8, 1))
        ' SMAW with no homologation for welder 922071 leaves the joint unresolved.
        Bd.Ejecutar("UPDATE gstpr_wm_datos_produccion_union SET soldador1 = 922071, proceso_soldadura = 'SMAW' WHERE id_union = @p0", idUnion)
        ' The log row has no weld date.
        Bd.Ejecutar("INSERT INTO DodoM_wps_no_homologado_log (id_union, cod_empleado, proceso_soldadura, f_crear) VALUES (@p0, '922071', 'SMAW', NOW())", idUnion)
        Using frm As New LorneRel_NoHomologadasForm(idAsunto, "j22test")
            ' Sin WPS homologado para el soldador: pendiente; «Marcar resuelta» la deja resuelta para reenvío.
            Llamar(frm, "CargarRevalidacion", CObj(Nothing))
            Dim dgv = CType(Valor(frm, "dgv"), DataGridView)
            ' No homologated WPS gives state PENDIENTE.
            Assert.Equal("PENDIENTE", CStr(CType(dgv.DataSource, DataTable).Rows(0)("estado")))
            ' Marking with the form's reason moves it to RESUELTA after reload.
            Bd.Escalar("CALL sp_cliente_uniones_marcar_resuelta_para_reenvio(@p0, @p1, 'j22test')", idUnion, CStr(Llamar(frm, "ObtenerMotivoResolucion")))
            Llamar(frm, "CargarRevalidacion", CObj(Nothing))
            Assert.Equal("RESUELTA", CStr(CType(dgv.DataSource, DataTable).Rows(0)("estado")))
        End Using
        ' Coladas: colada vacía rechazada; la misma fecha de inicio corrige la colada en vez de abrir otra vigencia.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Bd.Escalar("CALL sp_colada_vigencia_guardar(@p0, 1, '  ', '2025-01-01', 'j22test')", idAsunto))
        Assert.Contains("obligatorios", ex.Message)
        Bd.Escalar("CALL sp_colada_vigencia_guardar(@p0, 1, 'C-1', '2025-01-01', 'j22test')", idAsunto)
        ' Same start date for the same material corrects C-1 to C-2 instead of adding a row.
        Bd.Escalar("CALL sp_colada_vigencia_guardar(@p0, 1, 'C-2', '2025-01-01', 'j22test')", idAsunto)
        ' A single colada remains for the asunto.
        Assert.Equal("C-2", CStr(Bd.Escalar("SELECT GROUP_CONCAT(colada) FROM DodoM_material_aporte_colada_vigencia WHERE id_asunto = @p0", idAsunto)))
    End Sub
End Class
