Imports System.IO
Imports System.Reflection

''' <summary>
''' Trabajos J60–J66: importación de ficheros de cliente LorneRel (WDUMP/SDUMP/FJDUMP) desde
''' LorneRel_ResumenImportacionForm, a través de los métodos que llaman sus botones.
''' </summary>
Public Class Trabajos_J60_J66
    Private Const AsuntoPrueba As Integer = 922060

    ''' <summary>Llama un método (privado) del formulario o del importador como lo hace su botón.</summary>
    Private Shared Function Llamar(obj As Object, metodo As String, ParamArray args() As Object) As Object
        If args Is Nothing Then args = New Object() {Nothing}
        Dim mi = obj.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).
            First(Function(m) m.Name = metodo AndAlso m.GetParameters().Length = args.Length)
        Try
            Return mi.Invoke(obj, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Propiedad o campo (también privados) de un resultado.</summary>
    Private Shared Function Valor(obj As Object, nombre As String) As Object
        Const F = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        Dim pi = obj.GetType().GetProperty(nombre, F)
        If pi IsNot Nothing Then Return pi.GetValue(obj)
        Return obj.GetType().GetField(nombre, F).GetValue(obj)
    End Function

    Private Shared Sub PrepararAsunto(idAsunto As Integer, codigo As String)
        Bd.Ejecutar("DELETE FROM asuntos WHERE id_asunto = @p0", idAsunto)
        Bd.Ejecutar("INSERT INTO asuntos (id_asunto, asunto) VALUES (@p0, @p1)", idAsunto, codigo)
    End Sub

    ''' <summary>
    ''' Deja el asunto de prueba sin importaciones previas y con el diccionario WDUMP que casa
    ''' ISO Number / Spool No. / Weld No. con isométricos, tramos y uniones (filtrando por la isométrica).
    ''' </summary>
    Private Shared Sub PrepararImportacionWdump(idAsunto As Integer, codigo As String)
        PrepararAsunto(idAsunto, codigo)
        For Each sufijo In {"ids", "conflictos", "csv"}
            Bd.Ejecutar("DROP TABLE IF EXISTS `DodoM_import_" & codigo.ToLowerInvariant() & "_wdump_" & sufijo & "`")
        Next
        Bd.Ejecutar("DELETE FROM dodoM_import_ficheros WHERE id_asunto = @p0", idAsunto)
        Bd.Ejecutar("DELETE u FROM gstpr_wm_uniones u JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico WHERE i.id_asunto = @p0", idAsunto)
        Bd.Ejecutar("DELETE t FROM gstpr_wm_tramos t JOIN gstpr_wm_isometricos i ON i.id_isometrico = t.id_isometrico WHERE i.id_asunto = @p0", idAsunto)
        Bd.Ejecutar("DELETE FROM gstpr_wm_isometricos WHERE id_asunto = @p0", idAsunto)
        Bd.Ejecutar("DELETE FROM dodoM_import_diccionario WHERE id_asunto = @p0", idAsunto)
        Const Ins = "INSERT INTO dodoM_import_diccionario (campo, id_asunto, id_tipo_fichero, is_importable, is_principal, orden_resolucion, " &
                    "tabla_origen, col_or_lectura, col_or_id, campo_tabla_ids, col_or_id_aux1, col_dt_id_aux1) VALUES (@p0, @p1, 1, 1, @p2, @p3, @p4, @p5, @p6, @p6, @p7, @p8)"
        Bd.Ejecutar(Ins, "ISO Number", idAsunto, 1, 1, "gstpr_wm_isometricos", "cod_isometrico", "id_isometrico", "id_asunto", DBNull.Value)
        Bd.Ejecutar(Ins, "Spool No.", idAsunto, 0, 2, "gstpr_wm_tramos", "cod_tramo", "id_tramo", "id_isometrico", "ISO Number")
        Bd.Ejecutar(Ins, "Weld No.", idAsunto, 0, 3, "gstpr_wm_uniones", "cod_union", "id_union", "id_isometrico", "ISO Number")
        ' Fecha (is_fecha): Weld Date pasa a DATE en la tabla de ids y la fase 2 la escribe en la producción de la unión.
        Bd.Ejecutar("INSERT INTO dodoM_import_diccionario (campo, id_asunto, id_tipo_fichero, is_importable, is_fecha, tipo_dato, formato, " &
                    "tabla_origen, col_or_lectura, col_or_id, campo_tabla_ids, tabla_destino, col_dt_lectura, col_dt_id_aux1, col_or_id_aux1) " &
                    "VALUES ('Weld Date', @p0, 1, 1, 1, 'FECHA', 'dd-MMM-yyyy', 'gstpr_wm_datos_produccion_union', 'fecha_soldado', 'fecha_soldado', " &
                    "'fecha_soldado', 'gstpr_wm_datos_produccion_union', 'fecha_soldado', 'id_union', 'id_union')", idAsunto)
    End Sub

    Private Shared Function NuevoImportador(idAsunto As Integer) As importacion_datos_cliente
        Return New importacion_datos_cliente(New Conexion(Nothing), idAsunto.ToString(), "j22test", "1")
    End Function

    <Fact>
    Public Sub J60_Importar_WDUMP_staging_y_DML()
        PrepararImportacionWdump(AsuntoPrueba, "J60TEST")
        Dim ruta = Path.Combine(Path.GetTempPath(), "j60_wdump_" & Guid.NewGuid().ToString("N") & ".csv")
        File.WriteAllLines(ruta, {
            "ISO Number;Spool No.;Weld No.;Weld Type;Dia inch;Weld Date",
            "J60-ISO-1;SP01;W1;BW;2;01-Mar-2025",
            "J60-ISO-1;SP01;W2;SW;1;"})
        Dim imp = NuevoImportador(AsuntoPrueba)
        Using frm As New LorneRel_ResumenImportacionForm(imp)
            Dim r1 = Llamar(frm, "EjecutarFase1EnSegundoPlano", ruta, False, Nothing)
            Assert.True(CBool(Valor(r1, "Ok")), "fase 1: " & CStr(Valor(r1, "MensajeError")) & " / " & imp.UltimoError)
            Dim idFichero = imp.UltimoIdFichero
            Assert.Equal(2L, CLng(Bd.Escalar("SELECT COUNT(*) FROM DodoM_import_j60test_wdump_csv WHERE id_fichero = @p0", idFichero)))
            Assert.True(imp.InsertMaestrosControlIdsPendiente)
            ' Confirmar en la revisión de diferencias (LorneRel_CompaneroConflictosForm.btnConfirmar, modo antes de control IDs).
            imp.ConfirmarDecisionesConflictosImportacion(idFichero, Nothing, True)
            Assert.Equal(0, imp.ContarConflictosBloqueantesImportacion(idFichero))
            Assert.True(imp.EjecutarControlIdsInsertMaestrosPorAsunto(idFichero, False, Nothing, Nothing), "INSERT maestros: " & imp.UltimoError)
            Dim r2 = Llamar(frm, "EjecutarAnalisisFase2EnSegundoPlano", CObj(Nothing))
            Assert.True(CBool(Valor(r2, "Ok")), "fase 2: " & CStr(Valor(r2, "MensajeError")))
            ' «2. Aplicar INSERT/UPDATE» (btnFase2AplicarDml) con los planes del análisis.
            Dim planes = CType(Valor(frm, "_planes"), List(Of LorneRelPlanFilaImportacion))
            Assert.True(imp.EjecutarPlanesImportacionDml(planes, Nothing, Nothing, Nothing, idFichero), "DML: " & imp.UltimoError)
            Assert.Equal("2025-03-01", CStr(Bd.Escalar("SELECT DATE_FORMAT(p.fecha_soldado, '%Y-%m-%d') FROM gstpr_wm_datos_produccion_union p " &
                "JOIN gstpr_wm_uniones u ON u.id_union = p.id_union JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
                "WHERE i.id_asunto = @p0 AND u.cod_union = 'W1' AND p.f_eliminar IS NULL", AsuntoPrueba)))
        End Using
    End Sub
End Class
