' Runs the query buttons of the main form's queries panel end to end against a MySQL database.
' Each test builds its own case rows through Obra, opens a hidden main form through Ui, and starts
' a query with the form's private DispararMandoConsulta method. It then reads the .xlsx the query
' wrote through Xlsx, or the database rows the query changed. Ui's 60 ms WinForms timer answers
' every visible MessageBox with Respuesta, records its text in Mensajes, and then runs the head of
' a queue of actions against whatever preview or dialog is open. Actions must be queued with
' Pulsar or EnVentana before the call that opens their window, and they fire strictly in queue
' order.
Imports System.Reflection
Imports System.Threading
Imports DocumentFormat.OpenXml.Packaging
Imports Hc = DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' Trabajos J15–J26: las consultas de mandos del panel Consultas de Form_DodoMilenium.
''' Cada prueba crea su asunto (nombre "J18 PRUEBA": tablas WDUMP DodoM_import_j18_prueba_wdump_*,
''' filas separadas por el último fichero WDUMP del asunto), pulsa el botón del panel como el usuario
''' (DispararMandoConsulta), contesta la vista previa y los MessageBox, y comprueba lo que queda en el
''' .xlsx de C:\Solvirel_dodom\consultas_mandos (bajo Mono, un nombre con barras en el directorio de
''' trabajo) y en la base.
''' </summary>
Public Class Trabajos_J15_J26

    ' =============================================================================================
    ' J15 · Consulta 1 "Pendiente LorneRel": uniones de BD ausentes en el último WDUMP
    ' =============================================================================================
    <Fact>
    Public Sub J15_Consulta1_pendiente_LorneRel()
        ' Three unions on one isometric. W1 and W2 are found in the latest WDUMP file and W3 only
        ' in an older one, so only W3 should be reported as missing.
        Dim o As New Obra()
        Dim iso = o.Iso("J18-ISO-1")
        Dim w1 = o.Union(iso, "W1"), w2 = o.Union(iso, "W2"), w3 = o.Union(iso, "W3")
        Dim viejo = o.Wdump()                        ' un fichero anterior no cuenta
        o.FilaWdump(viejo, w3, "J18-ISO-1", "W3")
        ' Created after the first file, so its id is higher and it is the latest file the query
        ' reads.
        Dim fic = o.Wdump()
        o.FilaWdump(fic, w1, "J18-ISO-1", "W1")      ' casada por id
        ' When idUnion is Nothing, no ids row is written, so W2 can only be matched by its ISO
        ' number and weld number text.
        o.FilaWdump(fic, Nothing, "J18-ISO-1", "W2") ' casada por clave ISO + soldadura
        For Each corte In {1, 2}                      ' W3 cortada dos veces y marcada nueva en ambas: una fila
            Obra.Insertar("gstpr_wm_datos_uniones_cortadas", "id_union", w3, "f_corte", Date.Today, "is_nueva", 1)
        Next
        ' WPS calculado: el GTAW de la combinación está dado de baja, así que vale el SMAW vigente.
        Dim espec = Obra.Insertar("gstpr_wm_uniones_especificacion", "cod_especificacion", "J15-ESP-" & o.Id)
        Dim tu = Obra.Insertar("gstpr_iso_tipo_union", "tipo_union", "BW", "cuenta_soldadas", "1", "cuenta_soportes", "0")
        ' The specification and union type stored on W3 are the pair that the combination rows
        ' inserted below are keyed on.
        o.Generales(w3, "cod_especificacion", espec, "tipo_union", tu)
        ' Both WPS rows get a combination row for the same specification and union type. Only the
        ' first carries f_eliminar, and the assertion expects the second one's procedure in the
        ' sheet.
        For Each w In {Obra.Insertar("gstpr_calidad_wps", "procedimiento", "GTAW J15-" & o.Id, "f_eliminar", Now), Obra.Insertar("gstpr_calidad_wps", "procedimiento", "SMAW J15-" & o.Id)}
            Obra.Insertar("DodoM_combinaciones_wps_hash", "id_especificacion", espec, "id_tipo_union", tu, "id_wps", w)
        Next
        Using ui As New Ui(o)
            ' The click is queued, not run yet. It waits in the Ui queue until the query's preview
            ' window shows this button.
            ui.Pulsar("Exportar Excel")
            ' Consulta returns the newest file for the prefix. Celdas maps each sheet name to its
            ' cell texts, and only Hoja1 is checked here.
            Dim celdas = Xlsx.Celdas(ui.Consulta(1, "datos_genericos_no_importables_"))("Hoja1")
            Assert.Contains("SMAW J15-" & o.Id, celdas)
            ' Single proves that the two cut rows for W3 did not duplicate it in the output.
            Assert.Single(celdas.Where(Function(c) c = "W3"))
            Assert.DoesNotContain("W1", celdas)
            Assert.DoesNotContain("W2", celdas)
            Assert.Contains("En BD, ausente en último WDUMP importado", celdas)
        End Using
    End Sub

    ' =============================================================================================
    ' J16 · Consulta 2 "Producción total": mes en curso, Excel con detalle, resumen, desglose y no importables
    ' =============================================================================================
    <Fact>
    Public Sub J16_Consulta2_produccion_total()
        Dim o As New Obra()
        Dim iso = o.Iso("J18-ISO-2")
        ' All three unions get the same type, the same 3-inch diameter and the same work zone, so
        ' only their production dates set them apart.
        Dim tu = Obra.Insertar("gstpr_iso_tipo_union", "tipo_union", "BW", "cuenta_soldadas", "1", "cuenta_soportes", "0")
        Dim dia = Obra.Insertar("gstpr_iso_diametros", "diametro_pulgadas", "3""", "diametro_centesimal", 3.0)
        Dim zona = Obra.Insertar("gstpr_wm_ubicacion", "cod_ubicacion", "J18-CAMPO")
        Dim delMes = o.Union(iso, "W1"), delMesAnterior = o.Union(iso, "W2"), sinSoldar = o.Union(iso, "W3")
        For Each u In {delMes, delMesAnterior, sinSoldar}
            o.Generales(u, "tipo_union", tu, "diametro", dia, "zona_trabajo", zona)
        Next
        o.Produccion(delMes, "fecha_soldado", Date.Today)
        ' Three days before the first of the current month always falls in the previous month,
        ' whatever today is, so W2 is outside the month filter.
        o.Produccion(delMesAnterior, "fecha_soldado", New Date(Date.Today.Year, Date.Today.Month, 1).AddDays(-3))
        For Each corte In {1, 2}                              ' W1 cortada dos veces: sigue siendo una fila
            Obra.Insertar("gstpr_wm_datos_uniones_cortadas", "id_union", delMes, "f_corte", Date.Today)
        Next
        ' Creates a latest WDUMP file with no rows. The query then has a file to compare against
        ' but finds none of the unions in it.
        o.Wdump()
        Using ui As New Ui(o)
            ui.Pulsar("Exportar Excel")
            Dim hojas = Xlsx.Celdas(ui.Consulta(2, "datos_genericos_produccion_total_"))
            ' The sheet names are compared in the order the workbook lists them.
            Assert.Equal({"Detalle", "Resumen", "Desglose", "No importables"}, hojas.Keys.ToArray())
            Assert.Contains("W1", hojas("Detalle"))
            Assert.Single(hojas("Detalle").Where(Function(c) c = "W1"))
            ' W2 was welded in the previous month and W3 has no production row, so neither reaches
            ' the detail sheet.
            Assert.DoesNotContain("W2", hojas("Detalle"))
            Assert.DoesNotContain("W3", hojas("Detalle"))
            Assert.Contains("J18-CAMPO", hojas("Resumen"))
            Assert.Contains("3", hojas("Resumen"))               ' 3 pulgadas sin soporte de la zona
            Assert.Contains("W3", hojas("No importables"))       ' ninguna unión está en el WDUMP
        End Using
    End Sub

    ' =============================================================================================
    ' J17 · Consulta 3 "Pendientes soldar": marcar, guardar en memoria, lote al desglose y Excel
    ' =============================================================================================
    <Fact>
    Public Sub J17_Consulta3_pendientes_soldar_lote_y_excel()
        Dim o As New Obra()
        Dim iso = o.Iso("J18-ISO-3")
        Dim w1 = o.Union(iso, "W1"), w2 = o.Union(iso, "W2"), soldada = o.Union(iso, "W3")
        o.Produccion(soldada, "fecha_soldado", Date.Today)
        For Each corte In {1, 2}                              ' W2 cortada dos veces: sigue siendo una fila
            Obra.Insertar("gstpr_wm_datos_uniones_cortadas", "id_union", w2, "f_corte", Date.Today.AddDays(-corte))
        Next
        Obra.Insertar("gstpr_wm_uniones", "id_isometrico", iso, "cod_union", "W4", "is_produccion", 1, "f_anular", Now)   ' anulada: no sale
        ' Filled inside a queued window action and read only after the Excel export returns, by
        ' which time the queue has already run that action.
        Dim lote As List(Of Integer) = Nothing
        ' The breakdown permission is passed explicitly because the default list holds only the
        ' thirteen query permissions.
        Using ui As New Ui(o, {"acceso_form_mando_consulta_3", "acceso_form_desgloseproduccioninversiones"})
            ' Runs once a visible window with this title appears, which happens only after the
            ' Consulta call further down starts query 3.
            ui.EnVentana("Mando consulta 3", Sub(f)
                                                  Dim dgv = Ui.Todos(f).OfType(Of DataGridView)().First()
                                                  Assert.Equal(2, dgv.Rows.Count)   ' la soldada y la anulada no salen
                                                  ' Rows are picked by their cod_union cell value, so
                                                  ' the check does not depend on the order of the
                                                  ' grid.
                                                  Dim fila = dgv.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("cod_union").Value) = "W1")
                                                  fila.Cells("seleccionar").Value = True
                                              End Sub)
            ' Stores the marked W1. The next button sends that stored batch to the production
            ' breakdown form.
            ui.Pulsar("Guardar en memoria")
            ui.Pulsar("Abrir en desglose producción")
            ' An empty title matches any visible window other than the main form, so the cuando
            ' condition is what holds this action back until the breakdown form is open.
            ui.EnVentana("", Sub(f)
                                 Dim d = Application.OpenForms.OfType(Of DesgloseProduccionInversiones)().First()
                                 Assert.True(d.ModoLoteConsulta3)
                                 ' Copied before the form is closed, so the later assertion reads
                                 ' this list rather than the form.
                                 lote = New List(Of Integer)(d.LoteIdsUnion)
                                 d.Close()
                             End Sub, Function() Application.OpenForms.OfType(Of DesgloseProduccionInversiones)().Any())
            ' Runs on the same preview, which is still visible after the breakdown form closes,
            ' and exports what was marked.
            ui.Pulsar("Exportar Excel")
            Dim celdas = Xlsx.Celdas(ui.Consulta(3, "datos_genericos_pendientes_soldar_"))("Pendientes_soldar")
            ' The batch holds only W1's id. W2 was listed in the grid but never marked.
            Assert.Equal({w1}, lote)
            Assert.Contains("W1", celdas)
            Assert.DoesNotContain("W2", celdas)
            ' «Generar» también cierra la vista con lo marcado y escribe el Excel.
            ui.EnVentana("Mando consulta 3", Sub(f)
                                                  Dim dgv = Ui.Todos(f).OfType(Of DataGridView)().First()
                                                  dgv.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("cod_union").Value) = "W2").Cells("seleccionar").Value = True
                                              End Sub)
            ' A second run of query 3. The queued W2 marking and this Generar click act on the new
            ' preview opened by the next Consulta call.
            ui.Pulsar("Generar")
            ' Celdas reads the newest file for the prefix, which is the one Generar just wrote.
            celdas = Xlsx.Celdas(ui.Consulta(3, "datos_genericos_pendientes_soldar_"))("Pendientes_soldar")
            Assert.Contains("W2", celdas)
            ' W1 was marked only in the first preview, so this second file holds only W2.
            Assert.DoesNotContain("W1", celdas)
        End Using
    End Sub

    ' =============================================================================================
    ' J18 · Consulta 4 "WDUMP soldado sin BD": Excel y volcado de fechas, soldador y WPS a producción
    ' =============================================================================================
    <Fact>
    Public Sub J18_Consulta4_wdump_soldado_sin_bd_y_volcado()
        Dim o As New Obra()
        Dim iso = o.Iso("J18-ISO-4")
        ' The welder's code is repeated in the Welder column of the WDUMP row below. After the
        ' volcado, soldador1 must hold this employee's id rather than that code.
        Dim soldador = Obra.Insertar("empleados", "nombre_completo", "Soldador J18", "cod_soldador_Portugal", "J18S" & o.Id)
        ' The WDUMP row's WPS_No text matches this row's wps_portugal value. The volcado must
        ' store the WPS id found through it.
        Dim wps = Obra.Insertar("gstpr_calidad_wps", "procedimiento", "GTAW", "wps_portugal", "J18-WPS-" & o.Id)
        ' W1 has no production row, W2 has only a fit-up date, and W3 is already welded in the
        ' database.
        Dim sinFila = o.Union(iso, "W1"), sinFecha = o.Union(iso, "W2"), yaSoldada = o.Union(iso, "W3")
        o.Produccion(sinFecha, "fecha_punteado", New Date(2025, 3, 1))
        o.Produccion(yaSoldada, "fecha_soldado", New Date(2025, 3, 2))
        Dim fic = o.Wdump()
        ' The dates come as text in several formats across these rows, and the assertions after
        ' the volcado check each one was parsed into the expected date.
        o.FilaWdump(fic, sinFila, "J18-ISO-4", "W1", "Weld_Date", "05-Mar-2025", "Fitup_Date", "03/03/2025", "Welder", "J18S" & o.Id, "WPS_No", "J18-WPS-" & o.Id)
        o.FilaWdump(fic, sinFecha, "J18-ISO-4", "W2", "Weld_Date", "2025-03-06", "Fitup_Date", "2025-03-04")
        o.FilaWdump(fic, yaSoldada, "J18-ISO-4", "W3", "Weld_Date", "2025-03-07")
        Using ui As New Ui(o)
            ui.Pulsar("Exportar Excel")
            ' W3 is left out because the database already has its weld date.
            Dim celdas = Xlsx.Celdas(ui.Consulta(4, "wdump_soldado_sin_bd_"))("wdump_soldado_sin_bd")
            Assert.Contains("W1", celdas)
            Assert.Contains("W2", celdas)
            Assert.DoesNotContain("W3", celdas)

            ' Queued after the export has finished, so it runs on the fresh preview opened by the
            ' second Consulta call.
            ui.Pulsar("Volcar producción WDUMP → BD")
            ' The preview is closed without exporting, so the Consulta call below waits for the
            ' volcado summary message instead of a file name.
            ui.Pulsar("Cerrar sin exportar")
            ui.Consulta(4, "wdump_soldado_sin_bd_", "Altas:")
            ' One insert for W1, which had no production row, and one update for W2, which already
            ' had one.
            Assert.Contains(ui.Mensajes, Function(m) m.Contains("Altas: 1") AndAlso m.Contains("Actualizaciones: 1") AndAlso m.Contains("Errores: 0"))
        End Using
        ' Only rows with f_eliminar null are read, that is, the live production row of the union.
        Dim p1 = Obra.Fila("SELECT fecha_soldado, fecha_punteado, soldador1, wps FROM gstpr_wm_datos_produccion_union WHERE id_union = @p0 AND f_eliminar IS NULL", sinFila)
        Assert.Equal(New Date(2025, 3, 5), CDate(p1(0)))
        Assert.Equal(New Date(2025, 3, 3), CDate(p1(1)))
        ' soldador1 holds the employee id looked up from the code, not the code text from the
        ' WDUMP.
        Assert.Equal(CStr(soldador), CStr(p1(2)))
        Assert.Equal(CStr(wps), CStr(p1(3)))
        Dim p2 = Obra.Fila("SELECT fecha_soldado, fecha_punteado FROM gstpr_wm_datos_produccion_union WHERE id_union = @p0 AND f_eliminar IS NULL", sinFecha)
        Assert.Equal(New Date(2025, 3, 6), CDate(p2(0)))
        Assert.Equal(New Date(2025, 3, 1), CDate(p2(1)))   ' solo rellena huecos
    End Sub

    ' =============================================================================================
    ' J19 · Consulta 5 "BD prod. sin WDUMP": producción de BD ausente del WDUMP, en formato LorneRel
    ' =============================================================================================
    <Fact>
    Public Sub J19_Consulta5_bd_produccion_sin_wdump()
        Dim o As New Obra()
        Dim iso = o.Iso("J18-ISO-5")
        ' The WPS's metal_aportacion_varilla text equals id_material_base in the vigencia row
        ' below. The export shows that row's colada as the filler trace.
        Dim wps = Obra.Insertar("gstpr_calidad_wps", "procedimiento", "GTAW 141", "wps_portugal", "J18-WPS5", "metal_aportacion_varilla", "91805")
        Obra.Insertar("DodoM_material_aporte_colada_vigencia", "id_asunto", o.Id, "id_material_base", 91805, "colada", "COLADA-J18", "f_inicio", New Date(2025, 1, 1))
        ' W1 is welded and W2 only tacked, and neither is in the WDUMP. W3 is welded but present
        ' in the latest file. W4 has no production at all.
        Dim soldada = o.Union(iso, "W1"), punteada = o.Union(iso, "W2"), enWdump = o.Union(iso, "W3"), sinProduccion = o.Union(iso, "W4")
        o.Produccion(soldada, "fecha_soldado", New Date(2025, 3, 5), "wps", wps)
        o.Produccion(punteada, "fecha_punteado", New Date(2025, 3, 4))
        o.Produccion(enWdump, "fecha_soldado", New Date(2025, 3, 5))
        ' Only W3 gets a WDUMP row, and it is matched by id.
        o.FilaWdump(o.Wdump(), enWdump, "J18-ISO-5", "W3")
        ' Only W1 gets a diameter, so the inches total can come only from it.
        o.Generales(soldada, "diametro", Obra.Insertar("gstpr_iso_diametros", "diametro_pulgadas", "3""", "diametro_centesimal", 3.0))
        For Each corte In {1, 2}                              ' W1 cortada dos veces: una unión, 3 pulgadas
            Obra.Insertar("gstpr_wm_datos_uniones_cortadas", "id_union", soldada, "f_corte", New Date(2025, 3, corte))
        Next
        Using ui As New Ui(o)
            ui.EnVentana("Mando consulta 5", Sub(f)
                                                  ' Two unions (W1 and W2) and 3 inches: W1's 3.0 is
                                                  ' counted once despite its two cut rows, and W2 adds
                                                  ' nothing because it has no diameter.
                                                  Assert.Equal("Total uniones: 2  |  Total pulgadas centesimales: 3", Ui.Todos(f).OfType(Of Label)().First(Function(l) l.Text.StartsWith("Total uniones")).Text)
                                                  Dim resumen = Ui.Todos(f).OfType(Of DataGridView)().First(Function(g) g.Name = "dgv_resumen_motivos_consulta_5")
                                                  Dim motivos = resumen.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("Motivo").Value)).ToList()
                                                  ' One summary row per reason, in this order,
                                                  ' followed by a closing TOTAL row.
                                                  Assert.Equal({"Ausente en último WDUMP importado", "Producción parcial sin fecha soldadura", "TOTAL"}, motivos)
                                              End Sub)
            ui.Pulsar("Exportar Excel")
            Dim celdas = Xlsx.Celdas(ui.Consulta(5, "bd_produccion_ausente_wdump_"))("bd_produccion_ausente_wdump")
            ' The header is in the export's column naming, and the internal motivo_resumen column
            ' stays out of the file.
            Assert.Contains("Weld No.", celdas)
            Assert.DoesNotContain("motivo_resumen", celdas)
            Assert.Contains("W1", celdas)
            Assert.Contains("W2", celdas)
            Assert.DoesNotContain("W3", celdas)
            Assert.DoesNotContain("W4", celdas)
            ' W1's weld date as it is written in the export: day, short month name and year.
            Assert.Contains("05-Mar-2025", celdas)
            Assert.Contains("COLADA-J18", celdas)                ' FILLER MTL TRACE1 de la colada vigente
            Assert.Contains("Producción en BD sin soldadura; no aparece en WDUMP cliente", celdas)
        End Using
    End Sub

    ' =============================================================================================
    ' J20 · Consulta 6 "Panel resumen": pulgadas por área del proyecto y gráfico exportado a PNG
    ' =============================================================================================
    <Fact>
    Public Sub J20_Consulta6_panel_resumen_pulgadas_por_area()
        Dim o As New Obra()
        ' The area comes from a unit linked to the isometric through a contract unit. Isometrics
        ' made with Iso have none.
        Dim unidad = Obra.Insertar("DodoM_norravex_unidad", "cod_unidad", "J18-AREA", "n_unidad", 1)
        Dim contrato = Obra.Insertar("DodoM_norravex_contrato_unidad", "id_unidad", unidad)
        Dim iso = Obra.Insertar("gstpr_wm_isometricos", "id_asunto", o.Id, "cod_isometrico", "J18-ISO-6", "id_contrato_unidad", contrato)
        Dim tu = Obra.Insertar("gstpr_iso_tipo_union", "tipo_union", "BW", "cuenta_soldadas", "1", "cuenta_soportes", "0")
        Dim dia = Obra.Insertar("gstpr_iso_diametros", "diametro_pulgadas", "4""", "diametro_centesimal", 4.0)
        ' The assertion below expects this zone code as CodZona1, and its inches then fill the
        ' campo_soldado column.
        Dim campo = Obra.Insertar("gstpr_wm_ubicacion", "cod_ubicacion", "F", "tipo_ubicacion", "1")
        Dim uniones As New List(Of Integer)
        For Each cod In {"W1", "W2"}
            Dim u = o.Union(iso, cod)
            uniones.Add(u)
            o.Generales(u, "tipo_union", tu, "diametro", dia, "zona_trabajo", campo)
            o.Produccion(u, "fecha_soldado", Date.Today)
        Next
        ' «Diferencias último WDUMP» lee las tablas WDUMP del asunto y solo su último fichero: W2 está
        ' solo en uno anterior, así que queda «WDUMP sin weld».
        o.FilaWdump(o.Wdump(), uniones(1), "J18-ISO-6", "W2", "Weld_Date", Date.Today.ToString("yyyy-MM-dd"))
        ' Written after the first file, so this is the latest file, and it holds only W1.
        o.FilaWdump(o.Wdump(), uniones(0), "J18-ISO-6", "W1", "Weld_Date", Date.Today.ToString("yyyy-MM-dd"))
        ' The values of each result row are joined with spaces into one string, so a whole row is
        ' compared at once.
        Dim wd = ResumenProyectoConsultas.CargarResumenWdumpDiff(o.Id).AsEnumerable().Select(Function(r) String.Join(" ", r.ItemArray)).ToList()
        Assert.Contains("J18-AREA 1 0 1 0 2", wd)
        ' Lo que el panel calcula al cargar (RefrescarTodoAsync → RefrescarResumenesProduccion) para el
        ' total de proyecto y el día de referencia.
        Dim detalle = ResumenProyectoConsultas.CargarDetalleProduccionUniones(o.Id, Nothing, Nothing, False)
        ' Empty filters keep every detail row.
        Dim resumen = ResumenProyectoConsultas.FiltrarDetalleProduccion(detalle, New ResumenProyectoConsultas.FiltrosResumen(), False)
        Dim zonas = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(o.Id)
        Assert.Equal("F", zonas.CodZona1)
        ' Two ranges are tried: one open at both ends and one from today to tomorrow. Both contain
        ' today's welds, so both must give the same totals.
        For Each rango In {Tuple.Create(CType(Nothing, Date?), CType(Nothing, Date?)), Tuple.Create(CType(Date.Today, Date?), CType(Date.Today.AddDays(1), Date?))}
            Dim t = ResumenProyectoConsultas.AgregarResumenProduccionPorArea(resumen, rango.Item1, rango.Item2, zonas)
            Dim fila = t.AsEnumerable().First(Function(r) CStr(r("area")) = "J18-AREA")
            Assert.Equal(2, CInt(fila("uniones")))
            ' Two unions of 4.0 centesimal inches each in the field zone give 8.
            Assert.Equal(8D, CDec(fila("campo_soldado")))
        Next
        ' Por semana, los periodos del gráfico van por fecha también al cambiar de año.
        Dim semanas = resumen.Copy()
        ' Works on a copy, so resumen is untouched. ImportRow adds a third row, a copy of the
        ' first, so that three dates can be set.
        semanas.ImportRow(semanas.Rows(0))
        ' One date falls in week 53 of the previous year. Sorting the labels as text would not
        ' give the expected order, so the check proves that periods follow their dates.
        Dim fechas = {New Date(2026, 3, 5), New Date(2025, 12, 30), New Date(2026, 2, 26)}
        For i = 0 To 2
            semanas.Rows(i)("fecha_soldado") = fechas(i)
        Next
        ' Weeks start on Monday here.
        Dim series = ResumenProyectoConsultas.ConstruirSeriesGrafico(semanas, Nothing, New ResumenProyectoConsultas.FiltrosResumen With {.Granularidad = ResumenProyectoConsultas.GranularidadGrafico.Semana}, DayOfWeek.Monday, zonas)
        Assert.Equal({"S53-2025", "S9-2026", "S10-2026"}, series.AsEnumerable().Select(Function(r) CStr(r("periodo"))))
        ' El botón de la consulta 6 abre el panel: sus resúmenes muestran el área y el gráfico se exporta a PNG
        ' (bajo Mono, System.Windows.Forms.DataVisualization no dibuja: el gráfico queda vacío).
        Dim png = IO.Path.Combine(IO.Path.GetTempPath(), "j20_grafico_" & o.Id & ".png")
        ' Removes a file left by an earlier run, so the length check below proves this run wrote
        ' the file.
        IO.File.Delete(png)
        Using ui As New Ui(o)
            ' Query 6 writes no Excel and opens the panel instead, so the test polls for the form
            ' rather than calling Consulta.
            ui.Llamar("DispararMandoConsulta", 6)
            Dim panel As Form = Nothing
            Assert.True(ui.Esperar(Function()
                                       panel = Application.OpenForms.OfType(Of Panel_Resumen_Proyecto)().FirstOrDefault()
                                       ' Polls until the panel is open and one of its grids shows
                                       ' the area code in a first cell. On failure, the message
                                       ' lists everything captured so far.
                                       Return panel IsNot Nothing AndAlso Ui.Todos(panel).OfType(Of DataGridView)().Any(Function(g) g.Rows.Cast(Of DataGridViewRow)().Any(Function(r) Convert.ToString(r.Cells(0).Value) = "J18-AREA"))
                                   End Function), "El panel resumen no mostró el área: " & String.Join(" | ", ui.Mensajes))
            Dim gb = Ui.Todos(panel).OfType(Of GroupBox)().First(Function(g) g.Text.StartsWith("Producción · total proyecto"))
            ' El total de proyecto arranca en miniatura: su celda de área se pinta con texto (bajo Mono, una
            ' fila más baja que su texto se pinta vacía).
            Assert.True(TextoPintado(gb.Controls.OfType(Of DataGridView)().First(), 0, 0), "La miniatura del total de proyecto se pinta vacía")
            ' GroupBox has no PerformClick, so its protected OnClick is invoked through reflection
            ' to raise Click.
            GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(gb, {EventArgs.Empty})   ' pulsar el resumen abre el gráfico
            ' Queued. The tick clicks it once a window other than the panel shows this button.
            ui.Pulsar("Exportar PNG…")
            ' Picks the save dialog by its title, types the path into its editable combo box and
            ' presses its Save button.
            ui.EnVentana("Save", Sub(f)
                                     Ui.Todos(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle <> ComboBoxStyle.DropDownList).Text = png
                                     Ui.Todos(f).OfType(Of Button)().First(Function(b) b.Text = "Save").PerformClick()
                                 End Sub)
            ' The confirmation is a MessageBox that the tick answers, so the wait ends once its
            ' text is recorded.
            Assert.True(ui.Esperar(Function() ui.Mensajes.Contains("Gráfico exportado.")), String.Join(" | ", ui.Mensajes))
            Assert.True(New IO.FileInfo(png).Length > 0)
            ' El área elegida se guarda y sigue elegida al reabrir el panel.
            Dim comboArea As Func(Of ComboBox) = Function() Ui.Todos(panel).OfType(Of ComboBox)().First(Function(c) c.Items.Count > 0 AndAlso c.Items(0).ToString() = "(todas)")
            comboArea().SelectedIndex = comboArea().FindStringExact("J18-AREA")
            panel.Close()
            ' First is used without waiting, so the panel must already be open when the call
            ' returns.
            ui.Llamar("DispararMandoConsulta", 6)
            panel = Application.OpenForms.OfType(Of Panel_Resumen_Proyecto)().First()
            ' The reopened panel starts with the area that was chosen before it was closed.
            Assert.Equal("J18-AREA", comboArea().Text)
            Assert.True(ui.Esperar(Function() Ui.Todos(panel).OfType(Of DataGridView)().Any(Function(g) g.Rows.Count > 0)))
            panel.Close()
        End Using
    End Sub

    ''' <summary>True si la celda, dibujada como en pantalla, tiene algún píxel distinto de su fondo.</summary>
    Private Shared Function TextoPintado(g As DataGridView, fila As Integer, col As Integer) As Boolean
        ' The cell rectangle in the grid's client coordinates, the same frame as the bitmap the
        ' grid draws into.
        Dim r = g.GetCellDisplayRectangle(col, fila, False)
        ' Width and height are kept at least 1, because a Bitmap cannot be created with a zero
        ' size.
        Using bmp As New Drawing.Bitmap(Math.Max(1, g.Width), Math.Max(1, g.Height))
            g.DrawToBitmap(bmp, New Drawing.Rectangle(0, 0, bmp.Width, bmp.Height))
            ' The background colour is whatever pixel lies two pixels inside the cell's top-left
            ' corner.
            Dim fondo = bmp.GetPixel(r.Left + 2, r.Top + 2)
            ' Scans from one pixel inside the left and top edges to three pixels before the right
            ' and bottom edges. For a cell from x 0 to 100, x runs from 1 to 97.
            For x = r.Left + 1 To r.Right - 3
                For y = r.Top + 1 To r.Bottom - 3
                    If bmp.GetPixel(x, y) <> fondo Then Return True
                Next
            Next
        End Using
        ' Also reached when the cell is too small: if r.Bottom - 3 is below r.Top + 1, the loops
        ' never run.
        Return False
    End Function

    ' =============================================================================================
    ' J21 · Consulta 7 "WDUMP caract. sin BD": Excel y volcado de faltantes y distintos con histórico
    ' =============================================================================================
    <Fact>
    Public Sub J21_Consulta7_caracteristicas_wdump_y_volcado()
        Dim o As New Obra()
        Dim iso = o.Iso("J18-ISO-7")
        Dim dia = Obra.Insertar("gstpr_iso_diametros", "diametro_pulgadas", "6""", "diametro_centesimal", 6.0)
        ' Every WDUMP row carries this material. matViejo is the value W2 holds before its
        ' correction.
        Dim matWdump = Obra.Insertar("gstpr_iso_material", "material", "J18-A106-" & o.Id)
        Dim matViejo = Obra.Insertar("gstpr_iso_material", "material", "J18-A105-" & o.Id)
        Dim incompleta = o.Union(iso, "W1"), distinta = o.Union(iso, "W2"), sinFila = o.Union(iso, "W3")
        ' W1's general row exists but has only zona_trabajo 0. The checks at the end expect the
        ' WDUMP's diameter and material on it.
        o.Generales(incompleta, "zona_trabajo", 0)
        o.Generales(distinta, "diametro", dia, "material", matViejo)
        Dim fic = o.Wdump()
        ' All three WDUMP rows carry the same 6-inch diameter and material, so W1 and W3 lack data
        ' while W2 differs only in material.
        For Each u In {Tuple.Create(incompleta, "W1"), Tuple.Create(distinta, "W2"), Tuple.Create(sinFila, "W3")}
            o.FilaWdump(fic, u.Item1, "J18-ISO-7", u.Item2, "Dia_inch", "6", "Material_Type", "J18-A106-" & o.Id)
        Next
        Using ui As New Ui(o)
            ui.Pulsar("Exportar Excel")
            ' W1 and W3, which have data to add, go to the Resumen sheet. W2, with its differing
            ' material column, goes to the master sheet.
            Dim hojas = Xlsx.Celdas(ui.Consulta(7, "datos_genericos_estado_unidades_faltantes_"))
            Assert.Contains("W1", hojas("Resumen"))
            Assert.Contains("W3", hojas("Resumen"))
            Assert.Contains("CASADA_SIN_FILA_CARACT", hojas("Resumen"))
            Assert.Contains("W2", hojas("consulta_7_maestro"))
            Assert.Contains("material", hojas("consulta_7_maestro"))

            ' Queued for a second preview, which is opened by the Consulta call further down.
            ui.Pulsar("Volcar faltantes WDUMP → BD")
            ' Runs after the volcado. The button is now disabled, so OnClick is raised through
            ' reflection to force a click. Then every row of the differences tab is selected for
            ' the next button.
            ui.EnVentana("Mando consulta 7", Sub(f)
                                                  ' Segunda pulsación: ya no queda nada que volcar y no escribe histórico.
                                                  Dim volcar = Ui.Todos(f).OfType(Of Button)().First(Function(b) b.Text = "Volcar faltantes WDUMP → BD")
                                                  Assert.False(volcar.Enabled)
                                                  GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(volcar, {EventArgs.Empty})
                                                  Dim tabs = Ui.Todos(f).OfType(Of TabControl)().First()
                                                  tabs.SelectedIndex = 1
                                                  Ui.Todos(tabs.TabPages(1)).OfType(Of DataGridView)().First().SelectAll()
                                              End Sub)
            ui.Pulsar("Corregir distintos (solo filas seleccionadas)")
            ui.Pulsar("Cerrar sin exportar")
            ' Waits for the volcado's closing message instead of a file name, since the preview is
            ' closed without exporting.
            ui.Consulta(7, "datos_genericos_estado_unidades_faltantes_", "Proceso de volcado finalizado")
            ' Two result messages are expected: one reporting one insert and one update, and
            ' another reporting no insert and one update.
            Assert.Contains(ui.Mensajes, Function(m) m.Contains("(INSERT): 1") AndAlso m.Contains("(UPDATE): 1"))
            Assert.Contains(ui.Mensajes, Function(m) m.Contains("(INSERT): 0") AndAlso m.Contains("(UPDATE): 1"))
        End Using
        ' El WDUMP "6" se resuelve al primer diámetro del catálogo con ese valor (puede ser de otra prueba);
        ' la unión distinta conserva el suyo, que también es "6".
        Dim diaResuelto = CInt(Bd.Escalar("SELECT MIN(id_diametro) FROM gstpr_iso_diametros WHERE diametro_centesimal = 6"))
        ' W2 keeps its own diameter id, while W1 and W3 get the resolved one. All three end with
        ' the WDUMP material.
        For Each u In {Tuple.Create(incompleta, diaResuelto), Tuple.Create(distinta, dia), Tuple.Create(sinFila, diaResuelto)}
            Dim g = Obra.Fila("SELECT diametro, material FROM gstpr_wm_datos_caracteristicas_union_generales WHERE id_union = @p0 AND f_eliminar IS NULL", u.Item1)
            Assert.Equal(CStr(u.Item2), CStr(g(0)))
            Assert.Equal(CStr(matWdump), CStr(g(1)))
        Next
        ' Las filas cambiadas dejan su versión anterior como histórico (f_eliminar puesto).
        Assert.Equal(CStr(matViejo), CStr(Obra.Fila("SELECT material FROM gstpr_wm_datos_caracteristicas_union_generales WHERE id_union = @p0 AND f_eliminar IS NOT NULL", distinta)(0)))
        ' Exactly one history row for W1, so the forced second click added none.
        Assert.Equal(1, CInt(Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_datos_caracteristicas_union_generales WHERE id_union = @p0 AND f_eliminar IS NOT NULL", incompleta)))
    End Sub

    ' =============================================================================================
    ' J22 · Consulta 8 "Resumen áreas": filtros de la vista previa y Excel Resumen / Detalle / Filtros
    ' =============================================================================================
    <Fact>
    Public Sub J22_Consulta8_resumen_areas_con_filtros()
        Dim o As New Obra()
        Dim unidad = Obra.Insertar("DodoM_norravex_unidad", "cod_unidad", "J18-AREA8", "n_unidad", 8)
        Dim contrato = Obra.Insertar("DodoM_norravex_contrato_unidad", "id_unidad", unidad)
        Dim iso = Obra.Insertar("gstpr_wm_isometricos", "id_asunto", o.Id, "cod_isometrico", "J18-ISO-8", "id_contrato_unidad", contrato)
        Dim tu = Obra.Insertar("gstpr_iso_tipo_union", "tipo_union", "BW", "cuenta_soldadas", "1", "cuenta_soportes", "0")
        Dim dia = Obra.Insertar("gstpr_iso_diametros", "diametro_pulgadas", "2""", "diametro_centesimal", 2.0)
        Dim campo = Obra.Insertar("gstpr_wm_ubicacion", "cod_ubicacion", "F", "tipo_ubicacion", "1")
        ' S1 is included so that the «Sin uniones S%» filter has something to drop.
        For Each cod In {"W1", "W2", "S1"}
            Dim u = o.Union(iso, cod)
            o.Generales(u, "tipo_union", tu, "diametro", dia, "zona_trabajo", campo)
            o.Produccion(u, "fecha_soldado", Date.Today)
        Next
        ' Un isométrico sin área, con la unión W30 y un soporte de 100.5 kg soldado.
        Dim isoSinArea = o.Iso("J18-ISO-8B")
        ' Its isometric came from Iso, so it has no contract unit and shows under «(sin área)». It
        ' also has no work zone.
        Dim w30 = o.Union(isoSinArea, "W30")
        o.Generales(w30, "tipo_union", tu, "diametro", dia)
        o.Produccion(w30, "fecha_soldado", Date.Today)
        Dim sop = Obra.Insertar("DodoM_soportes", "nombre", "SP-J22", "id_isometrico", isoSinArea)
        ' The support's weight, which the preview label shows with two decimals.
        Obra.Insertar("DodoM_soportes_despiece", "id_soporte", sop, "peso", 100.5D)
        Obra.Insertar("DodoM_soportes_fechas_datos", "id_soporte", sop, "id_soporte_fechas", 5, "f_etapa", Date.Today)
        Using ui As New Ui(o)
            ' All in one preview: filter by «(sin área)» and check the result, then reset the area
            ' to the first item and exclude S unions before exporting.
            ui.EnVentana("Mando consulta 8", Sub(f)
                                                  ' El área «(sin área)» muestra W30, y la etiqueta los kg del soporte (sin contar la fila TOTAL).
                                                  Dim area = Ui.Todos(f).OfType(Of ComboBox)().First(Function(c) c.Items.Contains("(sin área)"))
                                                  area.SelectedItem = "(sin área)"
                                                  Ui.Todos(f).OfType(Of Button)().First(Function(b) b.Text = "Aplicar filtros").PerformClick()
                                                  Assert.Contains("Total: 100.50 kg", Ui.Todos(f).OfType(Of Label)().First(Function(l) l.Text.StartsWith("Total:")).Text)
                                                  Assert.Equal({"W30"}, Ui.Todos(f).OfType(Of DataGridView)().First().Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("cod_union").Value)))
                                                  ' After this reset, the exported detail holds the
                                                  ' J18-AREA8 unions, so the area filter no longer
                                                  ' limits them to «(sin área)».
                                                  area.SelectedIndex = 0
                                                  Ui.Todos(f).OfType(Of CheckBox)().First(Function(c) c.Text = "Sin uniones S%").Checked = True
                                                  Ui.Todos(f).OfType(Of Button)().First(Function(b) b.Text = "Aplicar filtros").PerformClick()
                                              End Sub)
            ui.Pulsar("Exportar Excel")
            Dim hojas = Xlsx.Celdas(ui.Consulta(8, "resumen_areas_union_soportes_"))
            ' Sheet names in the order the workbook lists them.
            Assert.Equal({"Resumen", "Detalle uniones", "Filtros"}, hojas.Keys.ToArray())
            Assert.Contains("W1", hojas("Detalle uniones"))
            Assert.Contains("W2", hojas("Detalle uniones"))
            Assert.DoesNotContain("S1", hojas("Detalle uniones"))   ' filtro "Sin uniones S%"
            Assert.Contains("J18-AREA8", hojas("Resumen"))
            Assert.Contains("Filtros aplicados (consulta 8)", hojas("Filtros"))
        End Using
    End Sub

    ' =============================================================================================
    ' J23 · Consulta 9 "BD sold., EP sin Weld": soldadas en BD cuyo Weld Date del WDUMP está vacío
    ' =============================================================================================
    <Fact>
    Public Sub J23_Consulta9_bd_soldada_ep_sin_weld_date()
        Dim o As New Obra()
        Dim iso = o.Iso("J18-ISO-9")
        Dim wps = Obra.Insertar("gstpr_calidad_wps", "procedimiento", "SMAW", "wps_portugal", "J18-WPS9-" & o.Id)
        ' No combination rows exist for this specification, which is why the exported rows carry
        ' the «Sin hash WPS» reason.
        Dim espec = Obra.Insertar("gstpr_wm_uniones_especificacion", "cod_especificacion", "J18-ESP-" & o.Id)   ' sin combinación WPS
        ' W1 has an empty weld date in the WDUMP and W2 has one. W3 is not welded in the database.
        ' W4 has "NA" in the WDUMP.
        Dim sinWeldEp = o.Union(iso, "W1"), conWeldEp = o.Union(iso, "W2"), sinSoldar = o.Union(iso, "W3"), naEp = o.Union(iso, "W4")
        For Each u In {sinWeldEp, conWeldEp, sinSoldar, naEp}
            o.Generales(u, "cod_especificacion", espec)
        Next
        ' W3 gets no production, so it stays out even though its WDUMP weld date is also empty.
        For Each u In {sinWeldEp, conWeldEp, naEp}
            o.Produccion(u, "fecha_soldado", New Date(2025, 3, 5), "wps", wps)
        Next
        Dim fic = o.Wdump()
        o.FilaWdump(fic, sinWeldEp, "J18-ISO-9", "W1", "Weld_Date", "")
        o.FilaWdump(fic, conWeldEp, "J18-ISO-9", "W2", "Weld_Date", "2025-03-05", "WPS_No", "J18-WPS9-" & o.Id, "Welder", "S9")
        o.FilaWdump(fic, sinSoldar, "J18-ISO-9", "W3", "Weld_Date", "")
        ' "NA" counts as no weld date, and W4 is expected in the output.
        o.FilaWdump(fic, naEp, "J18-ISO-9", "W4", "Weld_Date", "NA")
        Using ui As New Ui(o)
            ui.Pulsar("Exportar Excel")
            Dim celdas = Xlsx.Celdas(ui.Consulta(9, "bd_soldado_ep_sin_weld_date_"))("Consulta_9")
            Assert.Contains("W1", celdas)
            Assert.Contains("W4", celdas)
            Assert.DoesNotContain("W2", celdas)
            Assert.DoesNotContain("W3", celdas)
            ' W1 appears once, so its union is not repeated across rows.
            Assert.Equal(1, celdas.Where(Function(c) c = "W1").Count())
            Assert.Contains("Sin hash WPS (características)", celdas)   ' motivo_resumen se exporta
            ' La unión W2, ya subida con el mismo perfil, propone soldador y WPS para las demás.
            Assert.Contains(celdas, Function(c) c.StartsWith("Capacidad histórica EP (perfil, 1 uniones): soldador S9 + WPS J18-WPS9-" & o.Id))
            ' Internal ids stay out of the file.
            Assert.DoesNotContain("id_union", celdas)
        End Using
    End Sub

    ' =============================================================================================
    ' J24 · Consulta 10 "Producción bridadas": uniones bridadas con su par de apriete y pernos
    ' =============================================================================================
    <Fact>
    Public Sub J24_Consulta10_produccion_bridadas()
        Dim o As New Obra()
        Dim iso = o.Iso("J18-ISO-10")
        Dim dia = Obra.Insertar("gstpr_iso_diametros", "diametro_pulgadas", "8""", "diametro_centesimal", 8.0)
        Dim perno = Obra.Insertar("gstpr_iso_diametros", "diametro_pulgadas", "7/8""", "diametro_centesimal", 0.875)
        Dim rating = Obra.Insertar("gstpr_iso_rating", "rating", "300#")
        Dim mat = Obra.Insertar("gstpr_iso_material", "material", "J18-A105-" & o.Id)
        ' A catalog row keyed by diameter, rating, serie 1 and material, the same values set on
        ' the unions below. It supplies the bolt count and bolt diameter expected in the sheet.
        Obra.Insertar("gstpr_wm_bridas_datos_par_apriete", "id_diametro", dia, "id_rating", rating, "id_serie", 1, "id_material", mat, "id_diametro_perno", perno, "n_pernos", 12, "par_100", "540")
        Dim bridada = o.Union(iso, "B1"), soldada = o.Union(iso, "W1")
        For Each u In {bridada, soldada}
            o.Generales(u, "diametro", dia, "rating", rating, "material", mat)
        Next
        ' Only B1 gets a flanged-union data row, and W1 is expected to stay out of the flanged
        ' list.
        Obra.Insertar("gstpr_wm_datos_caracteristicas_union_bridada_generales", "id_union", bridada, "id_serie", 1, "par_apriete", 540)
        o.Produccion(bridada, "fecha_embridado", New Date(2025, 3, 5), "fecha_apriete", New Date(2025, 3, 6))
        Using ui As New Ui(o)
            ' Closing the preview still lets the query write its file, which Consulta waits for
            ' and reads right after.
            ui.EnVentana("Mando consulta 10", Sub(f) f.Close())
            Dim celdas = Xlsx.Celdas(ui.Consulta(10, "datos_genericos_produccion_bridadas_"))("Produccion_bridadas")
            Assert.Contains("B1", celdas)
            Assert.DoesNotContain("W1", celdas)
            Assert.Contains("12", celdas)                  ' n_pernos del catálogo de par de apriete
            Assert.Contains("7/8""", celdas)              ' diámetro del perno
            Assert.Contains("300#", celdas)
        End Using
    End Sub

    ' =============================================================================================
    ' J25 · Consulta 11 "END sin producción": END pedidos o hechos sobre uniones sin producción
    ' =============================================================================================
    <Fact>
    Public Sub J25_Consulta11_end_sin_produccion()
        Dim o As New Obra()
        Dim iso = o.Iso("J18-ISO-11")
        ' The lowest id with cod_end 'Rx', taken from the existing catalog rather than created
        ' here.
        Dim rx = Bd.Id("SELECT id_end FROM gstpr_wm_end WHERE cod_end = 'Rx' ORDER BY id_end LIMIT 1")   ' el tipo Rx del catálogo
        ' W1 has no production row, W2 has production but no welder, and W3 is complete with a
        ' welder.
        Dim sinFila = o.Union(iso, "W1"), sinSoldador = o.Union(iso, "W2"), completa = o.Union(iso, "W3")
        o.Produccion(sinSoldador, "fecha_soldado", New Date(2025, 3, 5))
        o.Produccion(completa, "fecha_soldado", New Date(2025, 3, 5), "soldador1", "918")
        Dim remesa = Obra.Insertar("gstpr_wm_end_remesas", "cod_end_remesa", "REM-J18-" & o.Id, "id_asunto", o.Id)
        Dim informe = Obra.Insertar("gstpr_wm_end_informes", "cod_end_informe", "INF-J18-" & o.Id, "id_asunto", o.Id, "f_crear", Now)
        Dim rq1 = Obra.Insertar("gstpr_wm_end_requeridos", "id_union", sinFila, "id_end", rx)
        ' W1's requirement is in a remittance, W2's in a report, and W3's in neither.
        Obra.Insertar("gstpr_wm_end_requeridos_r_i", "id_end_requerido", rq1, "id_end_remesa", remesa)
        Dim rq2 = Obra.Insertar("gstpr_wm_end_requeridos", "id_union", sinSoldador, "id_end", rx)
        Obra.Insertar("gstpr_wm_end_requeridos_r_i", "id_end_requerido", rq2, "id_end_informe", informe)
        Obra.Insertar("gstpr_wm_end_requeridos", "id_union", completa, "id_end", rx)
        Dim bridadaPorTipo = o.Union(iso, "B1")              ' bridada por su tipo (10), sin fila de datos de bridada
        o.Generales(bridadaPorTipo, "tipo_union", 10)
        o.Produccion(bridadaPorTipo, "fecha_embridado", New Date(2025, 3, 5), "fecha_apriete", New Date(2025, 3, 6))
        ' A flanged union with fitting dates but no welder. It must not be reported as END without
        ' production.
        Obra.Insertar("gstpr_wm_end_requeridos", "id_union", bridadaPorTipo, "id_end", rx)
        Using ui As New Ui(o)
            ui.EnVentana("Mando consulta 11", Sub(f) f.Close())
            Dim celdas = Xlsx.Celdas(ui.Consulta(11, "end_sin_produccion_"))("END_sin_produccion")
            ' Two unions in total, W1 and W2.
            Assert.Contains(ui.Mensajes, Function(m) m.Contains("Uniones END sin producción: 2 (realizados: 1, marcadas: 1, en remesa: 1)"))
            Assert.Contains("W1", celdas)
            Assert.Contains("W2", celdas)
            Assert.DoesNotContain("W3", celdas)
            Assert.DoesNotContain("B1", celdas)
            Assert.Contains("sin fila producción", celdas)
            Assert.Contains("sin soldador", celdas)
            Assert.Contains("REM-J18-" & o.Id, celdas)
            Assert.Contains("INF-J18-" & o.Id, celdas)
            ' Pulsada otra vez antes de que acabe: la segunda espera empieza con la primera aún en
            ' marcha, y las dos terminan con su Excel.
            Dim antes = ui.Mensajes.Count
            ui.EnVentana("Mando consulta 11", Sub(f) f.Close())
            ui.EnVentana("Mando consulta 11", Sub(f) f.Close())
            ui.Llamar("DispararMandoConsulta", 11)
            ui.Llamar("DispararMandoConsulta", 11)
            ' Each run ends with either an «Excel generado» or an «Error» message.
            Dim nuevos = Function() ui.Mensajes.Skip(antes).Where(Function(m) m.StartsWith("Excel generado") OrElse m.StartsWith("Error")).ToList()
            Assert.True(ui.Esperar(Function() nuevos().Count >= 2), String.Join(" | ", ui.Mensajes.Skip(antes)))
            Assert.DoesNotContain(nuevos(), Function(m) m.StartsWith("Error"))
        End Using
    End Sub

    ' =============================================================================================
    ' J26 · Consulta 13 "Backlog END": cascada de END requeridos / ejecutados / pendientes por nivel
    ' =============================================================================================
    <Fact>
    Public Sub J26_Consulta13_backlog_end()
        Dim o As New Obra()
        Dim unidad = Obra.Insertar("DodoM_norravex_unidad", "cod_unidad", "J18-AREA13", "n_unidad", 13)
        Dim contrato = Obra.Insertar("DodoM_norravex_contrato_unidad", "id_unidad", unidad)
        Dim iso = Obra.Insertar("gstpr_wm_isometricos", "id_asunto", o.Id, "cod_isometrico", "J18-ISO-13", "id_contrato_unidad", contrato)
        Dim rx = Bd.Id("SELECT id_end FROM gstpr_wm_end WHERE cod_end = 'Rx' ORDER BY id_end LIMIT 1")   ' el tipo Rx del catálogo
        Dim informe = Obra.Insertar("gstpr_wm_end_informes", "cod_end_informe", "INF-J18-13-" & o.Id, "id_asunto", o.Id, "f_crear", Now)
        Dim tu = Obra.Insertar("gstpr_iso_tipo_union", "tipo_union", "BW", "cuenta_soldadas", "1", "cuenta_soportes", "0")
        Dim campo = Obra.Insertar("gstpr_wm_ubicacion", "cod_ubicacion", "F")   ' zona de campo: «Taller» las deja fuera
        For Each cod In {"W1", "W2", "W3"}
            Dim u = o.Union(iso, cod)
            o.Generales(u, "tipo_union", tu, "zona_trabajo", campo)
            ' Welded two days ago, inside the 30-day window the filter uses.
            o.Produccion(u, "fecha_soldado", Date.Today.AddDays(-2), "soldador1", "918")
            Dim rq = Obra.Insertar("gstpr_wm_end_requeridos", "id_union", u, "id_end", rx, "f_crear", Now)
            ' Only W1's requirement is linked to the report, so only W1 counts as tested.
            If cod = "W1" Then Obra.Insertar("gstpr_wm_end_requeridos_r_i", "id_end_requerido", rq, "id_end_informe", informe, "f_crear", Now)
        Next
        ' Lo que calcula el RefrescarAsync del panel: instantánea del asunto y cascada por área.
        Dim snap = InformesPorDiaConsultas.CargarSnapshotCache(o.Id, "", "")
        ' The snapshot above is loaded with empty second and third arguments. The check below
        ' passes "T" as the second argument and also sets CampoTaller to "T".
        Dim filtro As New InformesPorDiaConsultas.FiltroInformesConsulta With {.IdAsunto = o.Id, .FechaDesde = Date.Today.AddDays(-30), .FechaHasta = Date.Today, .Nivel = InformesPorDiaConsultas.NivelJerarquia.Area, .IncluirVisual = True, .IncluirRxAtt = True}
        ' One area and one END type, so Single expects exactly one hierarchy row.
        Dim fila = InformesPorDiaConsultas.ProyectarDashboardDesdeCache(snap, filtro).DetalleJerarquia.AsEnumerable().Single()
        Assert.Equal("J18-AREA13", CStr(fila("dimension")))
        Assert.Equal("Rx", CStr(fila("cod_end")))
        Assert.Equal(3, CInt(fila("requeridas")))
        Assert.Equal(1, CInt(fila("ensayadas")))
        ' Pending equals required minus tested: 3 - 1 = 2.
        Assert.Equal(2, CInt(fila("pendientes")))
        Assert.Equal(3, CInt(fila("total_uniones")))          ' «Producidas» del área
        filtro.CampoTaller = "T"
        ' With "T", the field-zone unions drop out and the hierarchy is empty.
        Assert.Empty(InformesPorDiaConsultas.ProyectarDashboardDesdeCache(InformesPorDiaConsultas.CargarSnapshotCache(o.Id, "T", ""), filtro).DetalleJerarquia.Rows)
        ' El botón de la consulta 13 abre el panel, que muestra la misma cascada en su detalle (sus gráficos,
        ' bajo Mono, quedan vacíos).
        Using ui As New Ui(o)
            ui.Llamar("DispararMandoConsulta", 13)
            Dim panel As Form = Nothing, detalle As DataGridViewRow = Nothing
            Assert.True(ui.Esperar(Function()
                                       panel = Application.OpenForms.OfType(Of Panel_Informes_Consulta)().FirstOrDefault()
                                       If panel Is Nothing Then Return False
                                       ' Searches every cell of every grid for the area code, so
                                       ' the row is found whatever column holds it.
                                       detalle = Ui.Todos(panel).OfType(Of DataGridView)().SelectMany(Function(g) g.Rows.Cast(Of DataGridViewRow)()).FirstOrDefault(Function(r) r.Cells.Cast(Of DataGridViewCell)().Any(Function(c) Convert.ToString(c.Value) = "J18-AREA13"))
                                       Return detalle IsNot Nothing
                                   End Function), "El panel Backlog END no mostró el área: " & String.Join(" | ", ui.Mensajes))
            ' Cells are keyed by their column's DataPropertyName, the same names as the DataTable
            ' columns checked above.
            Dim valores = detalle.Cells.Cast(Of DataGridViewCell)().ToDictionary(Function(c) c.OwningColumn.DataPropertyName, Function(c) Convert.ToString(c.Value))
            Assert.Equal({"3", "1", "2"}, {valores("requeridas"), valores("ensayadas"), valores("pendientes")})
            Assert.Equal("3", valores("total_uniones"))
            ' El panel abre en modo «Semana»: el rango cubre semanas enteras, 7 días por semana pedida.
            Dim rango = DirectCast(GetType(Panel_Informes_Consulta).GetMethod("ResolverRangoFechas", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(panel, Nothing), Tuple(Of Date, Date, InformesPorDiaConsultas.GranularidadPeriodo))
            ' Like the range above, the number of weeks looked back is read from a private method
            ' of the panel through reflection.
            Dim semanas = CInt(GetType(Panel_Informes_Consulta).GetMethod("ResolverNumSemanasLookback", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(panel, Nothing))
            Assert.Equal(InformesPorDiaConsultas.GranularidadPeriodo.Semana, rango.Item3)
            ' An inclusive day count. For 4 weeks, end minus start is 27 days, plus 1 gives 28 = 7
            ' × 4.
            Assert.Equal(7 * semanas, (rango.Item2 - rango.Item1).Days + 1)
            panel.Close()
        End Using
    End Sub

    ' =============================================================================================
    ' Reglas y caminos de error de las consultas
    ' =============================================================================================

    ''' <summary>Sin el permiso de la consulta, o sin WDUMP importado, la consulta avisa y no escribe nada.</summary>
    <Fact>
    Public Sub Reglas_permiso_y_asunto_sin_wdump()
        Dim o As New Obra()
        ' One union and no WDUMP file for the case.
        o.Union(o.Iso("J18-ISO-R1"), "W1")
        ' Only query 4 is allowed, so query 1 is refused before it runs.
        Using ui As New Ui(o, {"acceso_form_mando_consulta_4"})
            Assert.Contains("No tiene permiso ""acceso_form_mando_consulta_1""", ui.Disparar(1))
            Assert.Contains("Error ejecutando consulta 4: No existe último fichero WDUMP importado para el asunto " & o.Id, ui.Disparar(4))
        End Using
        Using ui As New Ui(o)
            ' With all permissions, queries 1, 5, 9 and 7 each require a latest WDUMP file and
            ' report that it is missing.
            For Each n In {1, 5, 9}
                Assert.Contains("No existe último fichero WDUMP", ui.Disparar(n))
            Next
            Assert.Contains("No existe último fichero WDUMP", ui.Disparar(7))
        End Using
        ' The prefix includes this case's id, so files from other tests cannot match.
        Assert.Null(Xlsx.Ultimo("datos_genericos_no_importables_" & o.Id & "_"))
    End Sub

    ''' <summary>Resultados vacíos: avisos propios, vista previa que no deja exportar y ningún fichero.</summary>
    <Fact>
    Public Sub Reglas_sin_datos_no_exporta()
        Dim o As New Obra()
        Dim u = o.Union(o.Iso("J18-ISO-R2"), "W1")
        o.Produccion(u, "fecha_soldado", New Date(2020, 1, 10))   ' fuera del mes en curso
        Using ui As New Ui(o)
            ' With the default empty text, every message contains it, so Disparar returns after
            ' the first message.
            Assert.Contains("No se encontraron uniones bridadas para el asunto.", ui.Disparar(10))
            Assert.Contains("No hay uniones END sin producción en el asunto.", ui.Disparar(11))
            ui.Pulsar("Exportar Excel")           ' consulta 2 sin producción en el mes: avisa y sigue abierta
            ' Closes the preview that stays open after the warning, so query 2 can end.
            ui.Pulsar("Cerrar sin exportar")
            Assert.Contains("No hay datos para exportar.", ui.Disparar(2, "No hay datos para exportar."))
        End Using
        Assert.Null(Xlsx.Ultimo("datos_genericos_produccion_total_" & o.Id & "_"))
    End Sub

    ''' <summary>Vistas previas: "Generar" sin memoria, lote sin uniones pendientes y "Corregir distintos" sin filas elegidas.</summary>
    <Fact>
    Public Sub Reglas_vistas_previas_rechazan_acciones_vacias()
        Dim o As New Obra()
        Dim iso = o.Iso("J18-ISO-R3")
        Dim w1 = o.Union(iso, "W1")
        Dim mat = Obra.Insertar("gstpr_iso_material", "material", "J18-R3-A-" & o.Id)
        Obra.Insertar("gstpr_iso_material", "material", "J18-R3-B-" & o.Id)
        o.Generales(w1, "material", mat)
        o.FilaWdump(o.Wdump(), w1, "J18-ISO-R3", "W1", "Material_Type", "J18-R3-B-" & o.Id)
        Using ui As New Ui(o, {"acceso_form_mando_consulta_3", "acceso_form_mando_consulta_7", "acceso_form_desgloseproduccioninversiones"})
            ' Queued first. Generar on the query 3 preview, with nothing stored, yields «No hay
            ' uniones guardadas en memoria.».
            ui.Pulsar("Generar")
            ui.EnVentana("Mando consulta 3", Sub(f)
                                                  ' La unión se suelda mientras la vista previa está abierta: el lote la descarta.
                                                  o.Produccion(w1, "fecha_soldado", Date.Today)
                                                  Ui.Todos(f).OfType(Of DataGridView)().First().Rows(0).Cells("seleccionar").Value = True
                                              End Sub)
            ui.Pulsar("Guardar en memoria")
            ui.Pulsar("Abrir en desglose producción")
            ui.Pulsar("Cerrar sin exportar")
            ' Waits for the last expected message and returns every message since the call,
            ' joined.
            Dim m3 = ui.Disparar(3, "No quedan uniones pendientes")
            Assert.Contains("No hay uniones guardadas en memoria.", m3)
            Assert.Contains("No quedan uniones pendientes de soldadura en el lote.", m3)
            ' No breakdown form is opened for an empty batch.
            Assert.False(Application.OpenForms.OfType(Of DesgloseProduccionInversiones)().Any())

            ' Clears the grid selection on the differences tab, so the correction has no rows to
            ' work on.
            ui.EnVentana("Mando consulta 7", Sub(f)
                                                  Dim tabs = Ui.Todos(f).OfType(Of TabControl)().First()
                                                  tabs.SelectedIndex = 1
                                                  Ui.Todos(tabs.TabPages(1)).OfType(Of DataGridView)().First().ClearSelection()
                                              End Sub)
            ui.Pulsar("Corregir distintos (solo filas seleccionadas)")
            ui.Pulsar("Cerrar sin exportar")
            Assert.Contains("Seleccione una o más filas con diferencias en el grid.", ui.Disparar(7, "Seleccione una"))
        End Using
        ' W1 keeps its original material, so the rejected correction wrote nothing.
        Assert.Equal(CStr(mat), CStr(Obra.Fila("SELECT material FROM gstpr_wm_datos_caracteristicas_union_generales WHERE id_union = @p0 AND f_eliminar IS NULL", w1)(0)))
    End Sub

    ' =============================================================================================
    ' Ayudas: datos de un asunto de prueba, conducción de la interfaz y lectura de .xlsx
    ' =============================================================================================

    ''' <summary>Un asunto de prueba con sus isométricos, uniones y ficheros WDUMP.</summary>
    Friend NotInheritable Class Obra
        ''' <summary>
        ''' The case id stamped on the rows this helper writes. It is set once in the constructor.
        ''' </summary>
        Public ReadOnly Id As Integer
        ''' <summary>
        ''' Staging table names shared by every test. Rows of different cases are told apart by
        ''' id_fichero.
        ''' </summary>
        Public Const Tcsv As String = "DodoM_import_j18_prueba_wdump_csv"
        Public Const Tids As String = "DodoM_import_j18_prueba_wdump_ids"

        Public Sub New()
            ' The new id is at least 918000 and above any existing id. With ids up to 42 it gives
            ' 918000, and with 918004 it gives 918005. An empty table goes through IFNULL to 1,
            ' then 918000.
            Id = CInt(Bd.Escalar("SELECT GREATEST(918000, IFNULL(MAX(id_asunto), 0) + 1) FROM asuntos"))
            Bd.Ejecutar("INSERT INTO asuntos (id_asunto, asunto) VALUES (@p0, 'J18 PRUEBA')", Id)
            ' Tablas de staging como las crea la importación LorneRel (importacion_datos_cliente.TablasControlAsunto).
            Bd.Ejecutar("CREATE TABLE IF NOT EXISTS " & Tcsv & " (id_desglose_csv BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY, id_fichero BIGINT NOT NULL, num_linea_fichero INT, " &
                        String.Join(", ", {"ISO_Number", "Spool_No", "Weld_No", "Weld_Type", "Weld_Cat", "Dia_inch", "Thickness", "Material_Type", "Service_class", "Beveling_Date", "Fitup_Date", "Weld_Date", "Welder", "WPS_No", "WELDING_PROCESS"}.Select(Function(c) c & " TEXT")) &
                        ", KEY (id_fichero)) DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci")
            ' The ids table links a staging row, by id_desglose_csv, to its matched union. IF NOT
            ' EXISTS lets each new Obra run this again without error.
            Bd.Ejecutar("CREATE TABLE IF NOT EXISTS " & Tids & " (id_desglose_csv BIGINT NOT NULL PRIMARY KEY, id_isometrico INT, id_tramo INT, id_union INT, KEY (id_union))")
        End Sub

        ''' <summary>INSERT de pares columna/valor; devuelve el id autonumérico.</summary>
        Public Shared Function Insertar(tabla As String, ParamArray pares() As Object) As Integer
            Dim cols As New List(Of String), vals As New List(Of Object)
            ' pares must hold an even number of items: i steps by 2 over names and pares(i + 1) is
            ' the value.
            For i = 0 To pares.Length - 1 Step 2
                cols.Add(CStr(pares(i))) : vals.Add(pares(i + 1))
            Next
            ' Placeholders are numbered by value position. Insertar("t", "a", 1, "b", 2) builds
            ' INSERT INTO t (a, b) VALUES (@p0, @p1); SELECT LAST_INSERT_ID(); with 1 and 2 in
            ' that order.
            Dim sql = "INSERT INTO " & tabla & " (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", vals.Select(Function(v, k) "@p" & k)) & "); SELECT LAST_INSERT_ID();"
            ' LAST_INSERT_ID() in the same command yields the id of the row just inserted,
            ' converted with CInt.
            Return CInt(Bd.Escalar(sql, vals.ToArray()))
        End Function

        ''' <summary>Primera fila de una consulta (Nothing si no hay).</summary>
        Public Shared Function Fila(sql As String, ParamArray parametros() As Object) As Object()
            Using cn As New MySqlConnector.MySqlConnection(Bd.CadenaConexion)
                cn.Open()
                Using cmd As New MySqlConnector.MySqlCommand(sql, cn)
                    For i = 0 To parametros.Length - 1
                        ' Parameters are named @p0, @p1 and so on in argument order, matching the
                        ' placeholders the caller writes.
                        cmd.Parameters.AddWithValue("@p" & i, parametros(i))
                    Next
                    Using rd = cmd.ExecuteReader()
                        ' No row gives Nothing, and only the first row is ever read.
                        If Not rd.Read() Then Return Nothing
                        Dim v(rd.FieldCount - 1) As Object
                        rd.GetValues(v)
                        ' MySqlDateTime values become DateTime so callers can use CDate, and other
                        ' values pass through unchanged.
                        Return v.Select(Function(x) If(TypeOf x Is MySqlConnector.MySqlDateTime, CObj(CType(x, MySqlConnector.MySqlDateTime).GetDateTime()), x)).ToArray()
                    End Using
                End Using
            End Using
        End Function

        Public Function Iso(cod As String) As Integer
            Return Insertar("gstpr_wm_isometricos", "id_asunto", Id, "cod_isometrico", cod)
        End Function

        Public Function Union(idIso As Integer, cod As String, Optional idTramo As Object = Nothing) As Integer
            ' A missing tramo is stored as DBNull.Value, and every union is created with
            ' is_produccion 1.
            Return Insertar("gstpr_wm_uniones", "id_isometrico", idIso, "cod_union", cod, "id_tramo", If(idTramo, DBNull.Value), "is_produccion", 1)
        End Function

        Public Sub Generales(idUnion As Integer, ParamArray pares() As Object)
            ' id_union goes first, followed by the caller's pairs.
            Insertar("gstpr_wm_datos_caracteristicas_union_generales", {"id_union", CObj(idUnion)}.Concat(pares).ToArray())
        End Sub

        Public Sub Produccion(idUnion As Integer, ParamArray pares() As Object)
            ' f_crear is set to Now ahead of the caller's pairs.
            Insertar("gstpr_wm_datos_produccion_union", {"id_union", CObj(idUnion), "f_crear", CObj(Now)}.Concat(pares).ToArray())
        End Sub

        ''' <summary>Nuevo fichero WDUMP del asunto (el de id mayor es el último).</summary>
        Public Function Wdump() As Long
            ' Ids grow with each insert, so the last call for a case creates its latest file.
            Return Insertar("dodoM_import_ficheros", "id_tipo_fichero", 1, "id_asunto", Id, "cod_fichero_csv", "wdump.csv", "f_crear", Now)
        End Function

        ''' <summary>Fila del WDUMP (campos extra en pares columna/valor) y, si se casa, su fila de ids.</summary>
        Public Function FilaWdump(idFichero As Long, idUnion As Object, iso As String, weld As String, ParamArray campos() As Object) As Integer
            ' File id, ISO number and weld number are always written, and campos adds more columns
            ' as name/value pairs.
            Dim pares As New List(Of Object) From {"id_fichero", idFichero, "ISO_Number", iso, "Weld_No", weld}
            pares.AddRange(campos)
            Dim idCsv = Insertar(Tcsv, pares.ToArray())
            ' Without a union id no ids row exists, and the row is left to be matched by ISO and
            ' weld number.
            If idUnion IsNot Nothing Then Insertar(Tids, "id_desglose_csv", idCsv, "id_union", idUnion)
            Return idCsv
        End Function
    End Class

    ''' <summary>
    ''' Ventana principal sin mostrar, con el asunto y los permisos de mandos; los MessageBox se
    ''' cierran solos (respuesta por texto) y las acciones pendientes pulsan botones de las ventanas
    ''' que se abren (vista previa), en orden.
    ''' </summary>
    Friend NotInheritable Class Ui
        Implements IDisposable

        ''' <summary>
        ''' The text of every MessageBox seen, in order. Tests read it for results and errors.
        ''' </summary>
        Public ReadOnly Mensajes As New List(Of String)
        ''' <summary>
        ''' Decides how each MessageBox is answered, Yes by default.
        ''' </summary>
        Public Respuesta As Func(Of String, DialogResult) = Function(t) DialogResult.Yes
        Public ReadOnly Principal As New Form_DodoMilenium()
        ''' <summary>
        ''' Pending actions. Each one returns True once done and stays at the head of the queue
        ''' until then.
        ''' </summary>
        Private ReadOnly _acciones As New Queue(Of Func(Of Boolean))
        ''' <summary>
        ''' A WinForms timer, so its Tick runs on the UI thread and Atender can touch forms
        ''' directly.
        ''' </summary>
        Private ReadOnly _timer As New System.Windows.Forms.Timer() With {.Interval = 60}

        Public Sub New(o As Obra, Optional permisos As String() = Nothing)
            ' Installs a WinForms synchronization context, so awaited work resumes on this
            ' thread's message loop.
            SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
            Principal._asunto = o.Id
            Principal._auth_id = "918999"
            Principal._id_cliente = "0"
            ' Without a list, the permissions for queries 1 to 13 are granted.
            Principal._permisos = New ArrayList(If(permisos, Enumerable.Range(1, 13).Select(Function(n) "acceso_form_mando_consulta_" & n).ToArray()))
            ' Reading Handle creates the main form's window handle without showing the form.
            Dim h = Principal.Handle
            AddHandler _timer.Tick, AddressOf Atender
            _timer.Start()
        End Sub

        ''' <summary>Encola un clic en el primer botón visible con ese texto en otra ventana.</summary>
        Public Sub Pulsar(texto As String)
            _acciones.Enqueue(Function()
                                  ' Iterates a snapshot list of the open forms.
                                  For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                      If f Is Principal OrElse Not f.Visible Then Continue For
                                      Dim b = Todos(f).OfType(Of Button)().FirstOrDefault(Function(x) x.Text = texto AndAlso x.Visible AndAlso x.Enabled)
                                      ' The click is posted rather than run here, and True removes
                                      ' the action. When no such visible, enabled button exists
                                      ' yet, False keeps the action queued for the next tick.
                                      If b IsNot Nothing Then Diferir(f, AddressOf b.PerformClick) : Return True
                                  Next
                                  Return False
                              End Function)
        End Sub

        ''' <summary>Encola una acción libre sobre la ventana abierta cuyo título empieza por el texto dado.</summary>
        Public Sub EnVentana(titulo As String, accion As Action(Of Form), Optional cuando As Func(Of Boolean) = Nothing)
            _acciones.Enqueue(Function()
                                  ' A false cuando keeps the action queued.
                                  If cuando IsNot Nothing AndAlso Not cuando() Then Return False
                                  ' The first visible window, other than the main form, whose
                                  ' title starts with titulo. An empty titulo matches any such
                                  ' window.
                                  Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x IsNot Principal AndAlso x.Visible AndAlso x.Text.StartsWith(titulo))
                                  If f Is Nothing Then Return False
                                  Diferir(f, Sub() accion(f))
                                  Return True
                              End Function)
        End Sub

        ''' <summary>Ejecuta fuera del tick del temporizador: lo que abra un diálogo sigue siendo atendido.</summary>
        Private Sub Diferir(f As Form, accion As Action)
            ' BeginInvoke posts the action to the form's message queue, so the tick handler
            ' returns first. A modal dialog the action opens runs its own message loop, in which
            ' the timer keeps ticking and can answer it.
            f.BeginInvoke(New MethodInvoker(Sub()
                                                Try
                                                    accion()
                                                Catch ex As Exception
                                                    ' An exception in the action is recorded instead of
                                                    ' escaping the message loop.
                                                    Fallar(ex)
                                                End Try
                                            End Sub))
        End Sub

        Private Sub Fallar(ex As Exception)
            ' Drops the remaining actions, so nothing more is clicked after a failure.
            _acciones.Clear()
            ' Keeps only the first exception, which Esperar rethrows.
            If _fallo Is Nothing Then _fallo = ex
            For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot Principal).ToList()
                f.Close()   ' termina los bucles modales abiertos para que la prueba acabe
            Next
        End Sub

        Private _atendiendo As Boolean
        Private _fallo As Exception
        Private _limite As DateTime = DateTime.MaxValue
        Private Sub Atender(sender As Object, e As EventArgs)
            ' Guards against nested ticks: a tick arriving while another is still being handled
            ' does nothing.
            If _atendiendo Then Return
            _atendiendo = True
            Try
                ' _limite is set by Consulta and Disparar. Until then it is MaxValue and never
                ' trips.
                If DateTime.UtcNow > _limite Then
                    Throw New TimeoutException("Ventanas abiertas: " & String.Join(" | ", Application.OpenForms.Cast(Of Form)().Select(Function(f) f.GetType().Name & " '" & f.Text & "'")) &
                                               " · Mensajes: " & String.Join(" | ", Mensajes))
                End If
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    ' MessageBoxes are recognised by a type name containing "MessageBox".
                    If f.GetType().Name.Contains("MessageBox") AndAlso f.Visible Then
                        Dim texto = TextoMensaje(f)
                        Mensajes.Add(texto)
                        ' Setting DialogResult on a modal form closes it with that result.
                        f.DialogResult = Respuesta(texto)
                        ' At most one MessageBox is handled per tick, and queued actions wait
                        ' while a box is open.
                        Return
                    End If
                Next
                ' Runs the head action and dequeues it only when it reports True, so actions keep
                ' their order.
                If _acciones.Count > 0 AndAlso _acciones.Peek()() Then _acciones.Dequeue()
            Catch ex As Exception
                Fallar(ex)
            Finally
                _atendiendo = False
            End Try
        End Sub

        ''' <summary>Mono dibuja el texto del MessageBox sin Label: se lee de su campo privado.</summary>
        Private Shared Function TextoMensaje(f As Form) As String
            ' Tries the field names in turn, and the first one the form's type has supplies the
            ' text.
            For Each c In {"msgbox_text", "message", "text"}
                Dim fi = f.GetType().GetField(c, BindingFlags.NonPublic Or BindingFlags.Instance)
                If fi IsNot Nothing Then Return Convert.ToString(fi.GetValue(f))
            Next
            ' Falls back to the window title.
            Return f.Text
        End Function

        ''' <summary>
        ''' A depth-first walk of all child controls, each parent before its children.
        ''' </summary>
        Public Shared Iterator Function Todos(c As Control) As IEnumerable(Of Control)
            For Each h As Control In c.Controls
                Yield h
                For Each n In Todos(h)
                    Yield n
                Next
            Next
        End Function

        ''' <summary>
        ''' Pumps messages with DoEvents between checks, so the timer and posted actions keep
        ''' running while the test thread waits. The default wait is 60 s.
        ''' </summary>
        Public Function Esperar(condicion As Func(Of Boolean), Optional ms As Integer = 60000) As Boolean
            Dim fin = DateTime.UtcNow.AddMilliseconds(ms)
            Do
                Application.DoEvents()
                ' A failure recorded on the UI side ends the wait at once as an exception.
                If _fallo IsNot Nothing Then Throw New Exception("Fallo en la interfaz: " & _fallo.Message, _fallo)
                If condicion() Then Return True
                Thread.Sleep(10)
            Loop While DateTime.UtcNow < fin
            ' False on timeout. The caller decides whether that fails the test.
            Return False
        End Function

        ''' <summary>Llama a un miembro privado de la ventana principal.</summary>
        Public Function Llamar(nombre As String, ParamArray args() As Object) As Object
            ' The first method with this name and parameter count, public or not, instance or
            ' static.
            Dim mi = GetType(Form_DodoMilenium).GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).
                First(Function(m) m.Name = nombre AndAlso m.GetParameters().Length = args.Length)
            Try
                ' Static methods get Nothing as their target.
                Return mi.Invoke(If(mi.IsStatic, Nothing, Principal), args)
            Catch ex As TargetInvocationException
                ' Rethrows the method's own exception instead of the reflection wrapper.
                Throw ex.InnerException
            End Try
        End Function

        ''' <summary>
        ''' Pulsa el botón de la consulta n del panel y espera al MessageBox final; devuelve el .xlsx
        ''' nuevo cuyo nombre empieza por el prefijo dado (Nothing si no se escribe ninguno).
        ''' </summary>
        Public Function Consulta(n As Integer, prefijo As String, Optional mensajeFinal As String = Nothing) As String
            Dim antes = Mensajes.Count
            ' El mensaje final de cada consulta nombra el fichero escrito.
            If mensajeFinal Is Nothing Then mensajeFinal = prefijo & Principal._asunto & "_"
            ' Arms the tick timeout. After 90 s, the tick throws a TimeoutException listing the
            ' open windows and messages, and Fallar records it.
            _limite = DateTime.UtcNow.AddSeconds(90)
            Llamar("DispararMandoConsulta", n)
            ' Only messages after antes are considered, so earlier runs cannot end the wait. Any
            ' message starting with "Error" also ends it.
            Dim fin = Esperar(Function() Mensajes.Skip(antes).Any(Function(m) m.Contains(mensajeFinal) OrElse m.StartsWith("Error")))
            Dim errorMsg = Mensajes.Skip(antes).FirstOrDefault(Function(m) m.StartsWith("Error"))
            ' The error is checked first, so a failure shows its text rather than a timeout.
            Assert.True(errorMsg Is Nothing, errorMsg)
            Assert.True(fin, "La consulta " & n & " no terminó: " & String.Join(" | ", Mensajes))
            ' The newest file for the prefix, or Nothing if there is none.
            Return Xlsx.Ultimo(prefijo & Principal._asunto & "_")
        End Function

        ''' <summary>Pulsa el botón de la consulta n y devuelve los mensajes que muestra hasta que aparece el esperado (o el primero).</summary>
        Public Function Disparar(n As Integer, Optional esperado As String = "") As String
            Dim antes = Mensajes.Count
            _limite = DateTime.UtcNow.AddSeconds(90)
            Llamar("DispararMandoConsulta", n)
            ' The result of the wait is ignored. On timeout, the messages gathered so far are
            ' still returned.
            Esperar(Function() Mensajes.Skip(antes).Any(Function(m) m.Contains(esperado)))
            Return String.Join(" | ", Mensajes.Skip(antes))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stops the timer before disposing the main form.
            _timer.Stop()
            Principal.Dispose()
        End Sub
    End Class

    Friend NotInheritable Class Xlsx
        Public Const Carpeta As String = "C:\Solvirel_dodom\consultas_mandos\"

        ''' <summary>El .xlsx más reciente de la carpeta de mandos que empieza por el prefijo.</summary>
        Public Shared Function Ultimo(prefijo As String) As String
            ' A missing folder means no file was written, so Nothing is returned.
            If Not IO.Directory.Exists(Carpeta) Then Return Nothing
            ' Newest by last write time. The wildcard covers whatever follows the prefix.
            Return IO.Directory.GetFiles(Carpeta, prefijo & "*.xlsx").OrderByDescending(Function(p) IO.File.GetLastWriteTimeUtc(p)).FirstOrDefault()
        End Function

        ''' <summary>Textos de las celdas de cada hoja.</summary>
        Public Shared Function Celdas(ruta As String) As Dictionary(Of String, List(Of String))
            Assert.True(ruta IsNot Nothing AndAlso IO.File.Exists(ruta), "No se escribió el .xlsx")
            Dim r As New Dictionary(Of String, List(Of String))
            Using doc = SpreadsheetDocument.Open(ruta, False)
                Dim wb = doc.WorkbookPart
                ' Nothing when the workbook has no shared strings part. Cells then keep their own
                ' text.
                Dim compartidas = wb.SharedStringTablePart?.SharedStringTable.Elements(Of Hc.SharedStringItem)().Select(Function(s) s.InnerText).ToList()
                For Each hoja In wb.Workbook.Sheets.Elements(Of Hc.Sheet)()
                    Dim ws = CType(wb.GetPartById(hoja.Id), WorksheetPart)
                    ' Shared-string cells hold an index into the shared list: InnerText 3 means
                    ' the fourth item. Other cells keep their InnerText, numbers included.
                    r(hoja.Name) = ws.Worksheet.Descendants(Of Hc.Cell)().Select(
                        Function(c) If(c.DataType IsNot Nothing AndAlso c.DataType.Value = Hc.CellValues.SharedString AndAlso compartidas IsNot Nothing,
                                       compartidas(Integer.Parse(c.InnerText)), c.InnerText)).ToList()
                Next
            End Using
            ' Sheets were added in the order the workbook lists them, and tests compare the keys
            ' in that order.
            Return r
        End Function
    End Class

End Class
