' Drives the quality-control forms (Ensayos, End_Remesa, End_Informe, PorcentajeEnd_Marcaje and
' the welder homologation and rejection forms) through their own WinForms controls, then checks
' what the forms showed and the rows they left in the database. Each test builds a fresh Obra, so
' its ids and names do not clash with other tests' data. Clicks, waits and control lookups go
' through reflection helpers that raise protected event methods and read private fields. Every
' modal box is answered by a Dialogos timer that records its text. Forms are opened through
' AbrirEnsayos or AbrirForm so awaited work resumes on the UI thread that Clic and Esperar keep
' pumping.
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Trabajos J43–J50: ensayos (marcaje y resultados END), remesas, informes, Welding Book,
''' homologaciones de soldadores, catálogo WPS y rechazos de soldadores. Cada prueba crea su obra.
''' </summary>
Public Class Trabajos_J43_J50

    ''' <summary>
    ''' Passed as the auth id to every form and service here; J48 later expects this same value in
    ''' e_crear of the homologation row the form saved.
    ''' </summary>
    Private Const Auth As String = "9043"

    <Fact>
    Public Sub J43_Marcar_END_requeridos_y_porcentajes()
        ' Two unions, of which only the first gets marked, so the marked percentage the form works
        ' out later is 1 of 2.
        Dim o As New Obra("J43", 2)
        ' Each Using block owns one Dialogos; disposing it stops its timer, so no dialog answering
        ' leaks into the next block or test.
        Using d As New Dialogos()
            Dim frm = AbrirEnsayos(o)
            ' Picks the unit, the isometric, union index 0 and END button (3); the database checks
            ' at the end filter on id_end=3 and id_tipoensayo=3 to match.
            SeleccionarUnionesYEnd(frm, o, 3, 0)
            Clic(Buscar(Of Button)(G(frm, "gb_tipos_end"), "bt_marcar"))
            ' Esperar gives up quietly after its timeout, so the assertion after it is what fails;
            ' the joined dialog texts become the failure message, showing what the form actually
            ' said.
            Esperar(Function() d.Textos.Count > 0)
            Assert.True(d.Textos.Any(Function(t) t.Contains("Proceso realizado correctamente")), String.Join(" / ", d.Textos))
            ' Spool elegido: la lista pasa a ser la de sus uniones.
            Clic(Buscar(Of Button)(G(frm, "gb_tramos"), "(" & o.Tramo & ")"))
            ' The spool button was found by a text starting with "(tramo id)"; clicking it
            ' retitles the unions group with the spool code, which Obra built as "SP" followed by
            ' the Obra name.
            Assert.Equal("Uniones del Spool SP" & o.Nombre, G(frm, "gb_uniones").Text)
            ' Porcentajes genéricos del asunto: A/C 5, aleado 20, inox 50.
            For Each m In {"1:5", "2:20", "3:50"}
                ' Each pair is "material id:percentage" split on the colon. The rows go in after
                ' the form is open, so they only reach the screen when the isometric click below
                ' rebuilds the percentage table.
                Bd.Ejecutar("INSERT INTO gstpr_wm_porcentajes_end_generico_asunto (id_asunto, id_material_porcentaje_end, porcentaje) VALUES (@p0, @p1, @p2)", o.Asunto, CInt(m.Split(":"c)(0)), CInt(m.Split(":"c)(1)))
            Next
            ' % requerido por material: tipo de unión y END elegidos, el isométrico recalcula el cuadro.
            Clic(Buscar(Of Button)(G(frm, "gb_tipos_union"), "(" & o.TipoUnion & ")"))
            Clic(Buscar(Of Button)(G(frm, "gb_unidad_contrato"), "(" & o.ContratoUnidad & ")"))
            Clic(Buscar(Of Button)(G(frm, "gb_isometricos"), "(" & o.Iso & ")"))
            ' Obra gives every union the same material with id_material_end 1, which the form
            ' counts under the A/C boxes.
            Dim cuadro = G(frm, "tlp_porcentaje_end")
            ' Traced: the isometric has 2 A/C unions, 1 of them marked, so total 2, marked 1 and
            ' marked percentage 1 / 2 × 100 = 50.
            Assert.Equal("2", Buscar(Of TextBox)(cuadro, "tb_total_ac").Text)
            Assert.Equal("1", Buscar(Of TextBox)(cuadro, "tb_marcado_ac").Text)
            Assert.Equal("50", Buscar(Of TextBox)(cuadro, "tb_p_marcado_ac").Text)
            ' Sin porcentajes propios de ese tipo de unión y END, el cuadro propone los genéricos del asunto.
            Assert.Equal("5|20|50", String.Join("|", {"tb_p_req_ac", "tb_p_req_aleado", "tb_p_req_inox"}.Select(Function(n) Buscar(Of TextBox)(cuadro, n).Text)))
            ' The typed values replace the proposed generic ones; the button then saves all three
            ' materials for the chosen tipo de unión and END, as the final query reads back three
            ' rows.
            Buscar(Of TextBox)(cuadro, "tb_p_req_ac").Text = "10"
            Buscar(Of TextBox)(cuadro, "tb_p_req_aleado").Text = "25"
            Buscar(Of TextBox)(cuadro, "tb_p_req_inox").Text = "100"
            Clic(Buscar(Of Button)(cuadro, "bt_ac"))
            ' Assert.Contains with a predicate passes if any recorded dialog text matches,
            ' regardless of where it sits in the list.
            Assert.Contains(d.Textos, Function(t) t.Contains("Se han insertado los porcentajes"))
            ' Closing before leaving the Using keeps the form from outliving its Dialogos.
            frm.Close()
        End Using
        ' GROUP_CONCAT orders by material id and the decimal column comes back with four places,
        ' so 10, 25 and 100 read as "1:10.0000,2:25.0000,3:100.0000"; only rows without f_eliminar
        ' count.
        Assert.Equal("1:10.0000,2:25.0000,3:100.0000", Bd.Escalar("SELECT GROUP_CONCAT(id_material_porcentaje_end, ':', porcentaje ORDER BY id_material_porcentaje_end) FROM gstpr_wm_porcentajes_end WHERE f_eliminar IS NULL AND id_asunto=@p0 AND id_tipo_union=@p1 AND id_tipoensayo=3", o.Asunto, o.TipoUnion))
        ' The expected counts are written 1L and 0L because COUNT(*) yields a 64-bit integer, and
        ' a boxed Integer would not compare equal to it.
        Assert.Equal(1L, Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_end_requeridos WHERE f_eliminar IS NULL AND id_end=3 AND id_union=@p0", o.Uniones(0)))
        ' No f_eliminar filter here: union 1 must have no required row at all, not even a
        ' soft-deleted one.
        Assert.Equal(0L, Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_end_requeridos WHERE id_union=@p0", o.Uniones(1)))
        ' Obra gives the diameter and the Rx sector the same placas value; marking must create a
        ' sector row for that sector under union 0's required Rx.
        Assert.Equal(1L, Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_end_sectores s JOIN gstpr_wm_end_requeridos r USING (id_end_requerido) WHERE r.id_union=@p0 AND s.id_sector_rx=@p1", o.Uniones(0), o.SectorRx))
        ' Marking moves union 0's test state from the 1 Obra gave it to 2.
        Assert.Equal(2, CInt(Bd.Escalar("SELECT id_estado_ensayo FROM gstpr_wm_datos_estados_union WHERE f_eliminar IS NULL AND id_union=@p0", o.Uniones(0))))
    End Sub

    <Fact>
    Public Sub J44_Resultados_END_por_remesa_e_informe()
        Dim o As New Obra("J44", 3)
        ' Remesa and informe are created straight in the database; the forms pick them up through
        ' the "(id) code" text that their search boxes accept.
        Dim remesa = Nuevo("INSERT INTO gstpr_wm_end_remesas (cod_end_remesa, id_asunto) VALUES (@p0, @p1)", "REM" & o.Nombre, o.Asunto)
        Dim informe = Nuevo("INSERT INTO gstpr_wm_end_informes (cod_end_informe, id_asunto) VALUES (@p0, @p1)", "INF" & o.Nombre, o.Asunto)
        Using d As New Dialogos()
            Dim frm = AbrirEnsayos(o)
            ' Two unions are chosen, which is why exactly two release messages are expected
            ' further down.
            SeleccionarUnionesYEnd(frm, o, 3, 0, 1)
            ' Marcadas antes: su requerido ya existe y entra en la remesa igual.
            Clic(Buscar(Of Button)(G(frm, "gb_tipos_end"), "bt_marcar"))
            Esperar(Function() d.Textos.Count > 0)
            ' Cleared so the next wait sees only the answer to the remesa step.
            d.Textos.Clear()
            ' Remesa elegida en el buscador: las uniones marcadas entran en ella.
            Buscar(Of TextBox)(G(frm, "gb_remesas"), "id_end_remesa").Text = "(" & remesa & ") REM" & o.Nombre
            Clic(Buscar(Of Button)(G(frm, "gb_remesas"), "bt_añadir_a_remesa"))
            Esperar(Function() d.Textos.Count > 0)
            Assert.True(d.Textos.Any(Function(t) t.Contains("Proceso realizado correctamente")), String.Join(" / ", d.Textos))
            ' Informe elegido: ACEPTADO libera el ensayo de cada unión.
            Buscar(Of TextBox)(G(frm, "gb_informes"), "id_end_informe").Text = "(" & informe & ") INF" & o.Nombre
            Clic(Buscar(Of Button)(G(frm, "gb_informes"), "bt_añadir_resultado"))
            Clic(Buscar(Of Button)(G(frm, "gb_resultado"), "1_btaceptado"))
            ' Counting exactly 2 matches checks that each of the two unions is released once,
            ' neither skipped nor released twice.
            Assert.True(d.Textos.Where(Function(t) t.Contains("se ha liberado el ensayo completo")).Count() = 2, String.Join(" / ", d.Textos))
            frm.Close()
        End Using
        ' Tercera unión en la remesa, con dos sectores Rx; en End_Remesa el primero rechazado (RF) y después aceptado (A),
        ' sin liberar mientras el segundo sigue pendiente; aceptado el segundo, se libera.
        Dim req3 = Nuevo("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, liberado) VALUES (@p0, 3, '0')", o.Uniones(2))
        Nuevo("INSERT INTO gstpr_wm_end_requeridos_r_i (id_end_requerido, id_end_remesa, cerrado) VALUES (@p0, @p1, '0')", req3, remesa)
        Dim s2 = Nuevo("INSERT INTO gstpr_wm_sectores_rx (cod_sector_rx, placas) VALUES (@p0, @p1)", "T" & o.Asunto, "P" & o.Asunto)
        For Each s In {o.SectorRx, s2}
            Nuevo("INSERT INTO gstpr_wm_end_sectores (id_end_requerido, id_sector_rx, resultado) VALUES (@p0, @p1, 0)", req3, s)
        Next
        ' Characteristic 91 of the informe carries the date that the End_Remesa window shows once
        ' the informe is chosen.
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_end_informe (id_end_informe, id_caracteristica, valor, id_valor) VALUES (@p0, 91, '2026-12-10', 0)", informe)
        Using d As New Dialogos()
            ' texto_remesa presets the remesa the window loads; _id_cliente is a String here,
            ' while PorcentajeEnd_Marcaje later takes an Integer.
            Dim frm = AbrirForm(New End_Remesa With {._asunto = o.Asunto, ._auth_id = Auth, ._id_cliente = "0", .texto_remesa = "(" & remesa & ") REM" & o.Nombre})
            Dim grid = Buscar(Of DataGridView)(frm, "dtg_desglose_remesa")
            grid.ClearSelection()
            ' First throws if the union is missing from the breakdown, which also checks that the
            ' hand-made link put it in the remesa.
            grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id_union").Value) = o.Uniones(2)).Selected = True
            Clic(Buscar(Of Button)(Buscar(Of GroupBox)(frm, "gb_tipos_end"), "(3)"))
            Buscar(Of TextBox)(G(frm, "gb_informes"), "id_end_informe").Text = "(" & informe & ") INF" & o.Nombre
            ' El informe elegido en el buscador de la ventana recién abierta muestra su fecha.
            Assert.Equal("10-12-2026", Buscar(Of Button)(G(frm, "gb_informes"), "dtp_informe").Text)
            ' Each entry is "button:expected state:expected liberado". Traced: RF on the first
            ' sector gives 5:0; accepting the first while the second is pending keeps 5:0;
            ' accepting the second gives 6:1.
            For Each r In {o.SectorRx & "_rf:5:0", o.SectorRx & "_a:5:0", s2 & "_a:6:1"}
                d.Textos.Clear()
                Clic(Buscar(Of Button)(G(frm, "gb_informes"), "bt_añadir_resultado"))
                Clic(Buscar(Of Button)(G(frm, "gb_resultado"), "bt_rechazado"))
                ' bt_rechazado shows the per-sector buttons, named "<sector id>_rf" and "<sector
                ' id>_a"; the first split field picks one.
                Clic(Buscar(Of Button)(G(frm, "gb_resultado"), r.Split(":"c)(0)))
                ' Waiting for the save message before reading the database keeps the query from
                ' running ahead of the form's write.
                Esperar(Function() d.Textos.Any(Function(t) t.StartsWith("Se han guardado")))
                ' Split with a count of 2 keeps "5:0" together so it can be compared with the
                ' CONCAT of state and liberado.
                Assert.Equal(r.Split({":"c}, 2)(1), CStr(Bd.Escalar("SELECT CONCAT(e.id_estado_ensayo, ':', r.liberado) FROM gstpr_wm_datos_estados_union e JOIN gstpr_wm_end_requeridos r ON r.id_union=e.id_union AND r.f_eliminar IS NULL WHERE e.f_eliminar IS NULL AND e.id_union=@p0", o.Uniones(2))))
            Next
            frm.Close()
        End Using
        ' Three saves over two sectors leave just two live sector rows with a highest result of 1,
        ' so re-saving the first sector did not keep the RF result as a second live row.
        Assert.Equal("2:1", CStr(Bd.Escalar("SELECT CONCAT(COUNT(*), ':', MAX(s.resultado)) FROM gstpr_wm_end_sectores s WHERE s.f_eliminar IS NULL AND s.id_end_requerido=@p0", req3)))
        For Each u In o.Uniones.Take(2)
            ' For both first unions the link row in this remesa now carries the informe and a
            ' production data id.
            Assert.Equal(informe, CInt(Bd.Escalar("SELECT ri.id_end_informe FROM gstpr_wm_end_requeridos_r_i ri JOIN gstpr_wm_end_requeridos r USING (id_end_requerido) WHERE ri.f_eliminar IS NULL AND ri.id_datos_produccion_union IS NOT NULL AND ri.id_end_remesa=@p0 AND r.id_union=@p1", remesa, u)))
            Assert.Equal("1", CStr(Bd.Escalar("SELECT liberado FROM gstpr_wm_end_requeridos WHERE f_eliminar IS NULL AND id_union=@p0", u)))
            ' El estado de ensayo liberado lleva su fecha.
            Assert.Equal("6:1", CStr(Bd.Escalar("SELECT CONCAT(id_estado_ensayo, ':', f_estado_ensayo IS NOT NULL) FROM gstpr_wm_datos_estados_union WHERE f_eliminar IS NULL AND id_union=@p0", u)))
        Next
        ' LP final en dos uniones, solo la segunda en la remesa: el resultado del informe se guarda para ella.
        Nuevo("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, liberado) VALUES (@p0, 2, '0')", o.Uniones(0))
        ' Only union 1's LP required row is linked to the remesa; union 0 has one but no link.
        Dim req5 = Nuevo("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, liberado) VALUES (@p0, 2, '0')", o.Uniones(1))
        Nuevo("INSERT INTO gstpr_wm_end_requeridos_r_i (id_end_requerido, id_end_remesa, cerrado) VALUES (@p0, @p1, '0')", req5, remesa)
        ' The service is called directly with both unions; the empty mensaje shows that the union
        ' outside the remesa does not produce an error text.
        Dim gs = PorcentajeEndMarcajeAcciones.GuardarResultadoInformeEndRemesaAsync(New Funciones(o.Asunto.ToString(), Auth, "0"), Auth, informe, 2, {o.Uniones(0).ToString(), o.Uniones(1).ToString()}, 1, -1)
        ' Polled rather than blocked on: the thread carries a WinForms synchronization context, so
        ' continuations may wait for messages that Esperar pumps and a bare .Result would not.
        Esperar(Function() gs.IsCompleted)
        Assert.Equal("", gs.Result.mensaje)
        Assert.Equal(informe, CInt(Bd.Escalar("SELECT id_end_informe FROM gstpr_wm_end_requeridos_r_i WHERE f_eliminar IS NULL AND id_end_requerido=@p0", req5)))
    End Sub

    <Fact>
    Public Sub J45_Welding_Book_y_resumen_END()
        ' Two unions, only the first welded, so one data row in the book has welder and date and
        ' the other does not.
        Dim o As New Obra("J45", 2)
        ' Isométrico y uniones que van al Welding Book (la marca que deja la importación del cliente).
        Bd.Ejecutar("UPDATE gstpr_wm_isometricos SET is_welding_book = 1 WHERE id_isometrico = @p0", o.Iso)
        ' Both the isometric and its unions need the flag for the book to include them, per the
        ' comment above.
        Bd.Ejecutar("UPDATE gstpr_wm_uniones SET is_welding_book = 1 WHERE id_isometrico = @p0", o.Iso)
        Bd.Ejecutar("INSERT INTO gstpr_wm_revision_isometrico (revision, id_isometrico, id_asunto) VALUES ('B', @p0, @p1)", o.Iso, o.Asunto)
        ' La unión 1 soldada: soldador y fecha de soldadura (el Welding Book y el reducido los muestran).
        Bd.Ejecutar("INSERT INTO empleados (cod_empleado, apellidos, nombre, cod_soldador) VALUES (@p0, 'SOLDADOR', @p1, @p2)", o.Asunto, o.Nombre, "R4W1-" & o.Asunto)
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_produccion_union (id_union, soldador1, fecha_soldado) VALUES (@p0, @p1, '2026-03-05')", o.Uniones(0), o.Asunto)
        ' Su Rx en remesa y con informe del 10/12/2026 (la FECHA del grupo Rx del Welding Book).
        Dim req = Nuevo("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, liberado) VALUES (@p0, 3, '1')", o.Uniones(0))
        Dim remesa = Nuevo("INSERT INTO gstpr_wm_end_remesas (cod_end_remesa, id_asunto) VALUES (@p0, @p1)", "REM" & o.Nombre, o.Asunto)
        Dim inf = Nuevo("INSERT INTO gstpr_wm_end_informes (cod_end_informe, id_asunto) VALUES (@p0, @p1)", "INF" & o.Nombre, o.Asunto)
        Bd.Ejecutar("INSERT INTO gstpr_wm_end_requeridos_r_i (id_end_requerido, id_end_remesa, id_end_informe, cerrado) VALUES (@p0, @p1, @p2, '1')", req, remesa, inf)
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_end_informe (id_end_informe, id_caracteristica, valor) VALUES (@p0, 91, '2026-12-10')", inf)
        ' Línea del isométrico con su fluido en la copia de líneas, que se une por el número de línea (el SERVICIO).
        Dim linea = Nuevo("INSERT INTO gstpr_iso_linea (linea, id_asunto, id_n_linea) VALUES ('L1', @p0, @p0)", o.Asunto)
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_isometrico_generales (id_isometrico, linea) VALUES (@p0, @p1)", o.Iso, linea)
        ' The inner Nuevo creates the fluido first and its id goes straight into the copy row.
        Bd.Ejecutar("INSERT INTO gstpr_iso_linea_copy1 (id_n_linea, id_circ_fluido) VALUES (@p0, @p1)", o.Asunto, Nuevo("INSERT INTO DodoM_lineaswm_fluidos (cod_circ_fluido) VALUES (@p0)", "FL" & o.Asunto))
        ' Only the question about individual weldingmaps is answered No; every other box gets Yes.
        Using d As New Dialogos(Function(t) If(t.Contains("weldingmap individuales"), DialogResult.No, DialogResult.Yes))
            Dim frm = AbrirEnsayos(o)
            ' Welding Book del área: unidad elegida, no solo campo (la zona de la obra no es FW/GW) y botón "Area".
            Buscar(Of CheckBox)(G(frm, "gb_wb"), "ck_solo_campo").Checked = False
            Clic(Buscar(Of Button)(G(frm, "gb_unidad_contrato"), "(" & o.ContratoUnidad & ")"))
            Clic(Buscar(Of Button)(G(frm, "gb_wb"), "bt_wb_area"))
            ' Up to 120 seconds, since building the book is slow; the wait also stops on any text
            ' containing Error, so a failure does not burn the whole timeout.
            Esperar(Function() d.Textos.Any(Function(t) t.Contains("generado(s) correctamente") OrElse t.Contains("Error")), 120)
            Assert.True(d.Textos.Any(Function(t) t.Contains("Excel(s) generado(s) correctamente")), String.Join(" / ", d.Textos))
            ' Single fails unless exactly one file directly in the current directory has
            ' "Welding_Book\" and the Obra name in its path and ends in .xlsx.
            Dim libro = IO.Directory.GetFiles(Environment.CurrentDirectory).Single(Function(f) f.Contains("Welding_Book\" & o.Nombre & "_") AndAlso f.EndsWith(".xlsx"))
            ' TextoXlsx searches the raw XML of every part, so these checks pass whether the text
            ' sits in a cell or in the shared strings.
            Assert.Contains("ISO" & o.Nombre, TextoXlsx(libro))
            Assert.Contains("FL" & o.Asunto, TextoXlsx(libro))
            Using fs = IO.File.OpenRead(libro)
                ' Cabeceras de la plantilla (fila 5) sobre las columnas de fecha de soldadura y soldador; la unión 1 con los suyos.
                Dim hoja = New NPOI.XSSF.UserModel.XSSFWorkbook(fs).GetSheet("WB")
                ' Row index 4 is template row 5; columns 27 and 28 must still carry the headers
                ' the rows below are read against.
                Assert.Equal("F_SOLDADO|SOLDADOR1", hoja.GetRow(4).GetCell(27).StringCellValue & "|" & hoja.GetRow(4).GetCell(28).StringCellValue)
                ' Of the two data rows, the one whose column 18 reads "1" is union 1, the welded
                ' one.
                Dim fila = {hoja.GetRow(5), hoja.GetRow(6)}.Single(Function(r) r.GetCell(18).ToString() = "1")
                Assert.StartsWith("2026-03-05", fila.GetCell(27).ToString())
                Assert.Equal("R4W1-" & o.Asunto, fila.GetCell(28).ToString())
                ' La FECHA del informe, con el formato de fecha de la plantilla.
                Dim fecha = fila.Cells.Single(Function(x) x.CellType = NPOI.SS.UserModel.CellType.Numeric AndAlso hoja.GetRow(4).GetCell(x.ColumnIndex)?.ToString() = "FECHA")
                ' The format string becomes the failure message, showing what format the cell got
                ' if it is not a date format.
                Assert.True(NPOI.SS.UserModel.DateUtil.IsCellDateFormatted(fecha), fecha.CellStyle.GetDataFormatString())
                Assert.Equal(#12/10/2026#, CDate(fecha.DateCellValue))
            End Using
            ' Reducido del isométrico elegido.
            d.Textos.Clear()
            Clic(Buscar(Of Button)(G(frm, "gb_isometricos"), "(" & o.Iso & ")"))
            Clic(Buscar(Of Button)(G(frm, "gb_wb"), "bt_wb_reducido"))
            Esperar(Function() d.Textos.Any(Function(t) t.Contains("generado(s) correctamente") OrElse t.Contains("Error")), 120)
            ' Exactly one text means only the completion message appeared, with no question or
            ' error on the way.
            Assert.True(d.Textos.Count = 1, String.Join(" / ", d.Textos))
            Dim reducido = IO.Directory.GetFiles(Environment.CurrentDirectory).Single(Function(f) f.Contains(o.Nombre & "_ISO" & o.Nombre) AndAlso f.EndsWith("_reducido.xlsx"))
            Assert.Contains("WELDINGMAP reducido", TextoXlsx(reducido))
            Assert.Contains("R4W1-" & o.Asunto, TextoXlsx(reducido))
            Assert.Contains("2026-03-05", TextoXlsx(reducido))
            ' Resumen END: el Rx de la unión 1 en remesa y con informe (el de antes del Welding Book).
            d.Textos.Clear()
            ' The summary is written to a fixed folder with today's date in the file name, which
            ' the next lines rebuild to read it.
            Clic(Buscar(Of Button)(G(frm, "gb_informes"), "bt_excel_control"))
            Esperar(Function() d.Textos.Count > 0)
            Assert.True(d.Textos.Any(Function(t) t.Contains("Proceso terminado")), String.Join(" / ", d.Textos))
            Dim resumen = TextoXlsx("C:\Solvirel_dodom\Control_Calidad\Informes\Resumen_end_" & Now.ToString("yyyy-MM-dd") & ".xlsx")
            Assert.Contains("REM" & o.Nombre, resumen)
            Assert.Contains("INF" & o.Nombre, resumen)
            ' Reducido de un isométrico aún sin revisión: se genera igual.
            Bd.Ejecutar("DELETE FROM gstpr_wm_revision_isometrico WHERE id_isometrico = @p0", o.Iso)
            ' Deleting the earlier file first lets File.Exists prove a new one was written; the
            ' same path is expected, so the name does not change with the missing revision.
            IO.File.Delete(reducido)
            d.Textos.Clear()
            Clic(Buscar(Of Button)(G(frm, "gb_wb"), "bt_wb_reducido"))
            Esperar(Function() d.Textos.Any(Function(t) t.Contains("generado(s) correctamente") OrElse t.Contains("Error")), 120)
            Assert.True(IO.File.Exists(reducido), String.Join(" / ", d.Textos))
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J46_Mantener_remesas()
        ' Five unions: 0 and 1 move between remesas, 2 is rejected through Ensayos, and 3 and 4 go
        ' through PorcentajeEnd_Marcaje and End_Remesa.
        Dim o As New Obra("J46", 5)
        Dim lab = Nuevo("INSERT INTO gstpr_calidad_laboratorios (laboratorio, abreviatura) VALUES (@p0, 'TUV')", "LAB" & o.Nombre)
        Nuevo("INSERT INTO DodoM_laboratorio_inspector (nombre, id_laboratorio, activo) VALUES (@p0, @p1, 1)", "INSP" & o.Nombre, lab)
        Dim ventana = Nuevo("INSERT INTO gstpr_wm_end_ventanas (ventana_end) VALUES (@p0)", "V" & o.Nombre)
        Bd.Ejecutar("INSERT INTO empleados (cod_empleado, apellidos, nombre, cod_soldador) VALUES (@p0, 'TECNICO', @p1, @p2)", o.Asunto, o.Nombre, "W" & o.Asunto)
        Using d As New Dialogos()
            ' AlAbrir fires once per modal form; any form other than the "Remesa END" dialog
            ' returns at once but is still counted as seen.
            d.AlAbrir = Sub(f)
                            If f.Text <> "Remesa END" Then Return
                            Buscar(Of RadioButton)(f, "Crear remesa nueva").Checked = True
                            ' Elegir picks by visible item text in the first combo that offers it,
                            ' so the order of these three does not matter as long as each text
                            ' appears in only one combo.
                            Elegir(f, "Rx") : Elegir(f, "LAB" & o.Nombre) : Elegir(f, "V" & o.Nombre)
                            TecnicoEn(f).Text = "(" & o.Asunto & ") TECNICO, " & o.Nombre
                            ' Ticks the first item of the first CheckedListBox in the dialog.
                            Todos(Of CheckedListBox)(f).First().SetItemChecked(0, True)
                            Buscar(Of Button)(f, "Aceptar").PerformClick()
                        End Sub
            ' Desde Ensayos, "+" de remesas con el buscador vacío abre End_Remesa para crear una.
            Dim ensayos = AbrirEnsayos(o)
            ' The form's permission list is replaced with just the one that allows opening
            ' End_Remesa from the "+" button.
            ensayos._permisos = New ArrayList From {"acceso_form_end_remesa"}
            Clic(Buscar(Of Button)(G(ensayos, "gb_remesas"), "bt_remesa"))
            ' Single fails if the button opened no End_Remesa or more than one.
            Dim frm = Application.OpenForms.OfType(Of End_Remesa)().Single()
            Clic(Buscar(Of Button)(frm, "bt_remesa"))
            Assert.True(d.Textos.Any(Function(t) t.Contains("Remesa: ")), String.Join(" / ", d.Textos))
            frm.Close()
            ensayos.Close()
        End Using
        ' The Obra's Asunto is new, so the remesa created through the dialog is the only live one
        ' for it.
        Dim remesa = CInt(Bd.Escalar("SELECT id_end_remesa FROM gstpr_wm_end_remesas WHERE f_eliminar IS NULL AND id_asunto=@p0", o.Asunto))
        ' The characteristic 86 row written by the dialog carries the id of the laboratory chosen
        ' there; CLng makes the expected value a Long like the scalar.
        Assert.Equal(CLng(lab), Bd.Escalar("SELECT id_valor FROM gstpr_wm_datos_caracteristicas_end_remesa WHERE f_eliminar IS NULL AND id_caracteristica=86 AND id_end_remesa=@p0", remesa))
        ' ENDs de las dos uniones en la remesa (como los deja J44) y otra remesa abierta.
        Dim cod = CStr(Bd.Escalar("SELECT cod_end_remesa FROM gstpr_wm_end_remesas WHERE id_end_remesa=@p0", remesa))
        For Each u In o.Uniones.Take(2)
            ' etiqueta gets the last three digits of the union id; for union 123456 it is 456.
            Dim req = Nuevo("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, liberado, etiqueta) VALUES (@p0, 3, '0', @p1)", u, u Mod 1000)
            Nuevo("INSERT INTO gstpr_wm_end_requeridos_r_i (id_end_requerido, id_end_remesa, cerrado) VALUES (@p0, @p1, '0')", req, remesa)
        Next
        Dim otra = Nuevo("INSERT INTO gstpr_wm_end_remesas (cod_end_remesa, id_asunto) VALUES (@p0, @p1)", "OTRA" & o.Nombre, o.Asunto)
        Using d As New Dialogos()
            Dim frm = AbrirForm(New End_Remesa With {._asunto = o.Asunto, ._auth_id = Auth, ._id_cliente = "0",
                                ._permisos = New ArrayList From {"acceso_form_cambiar_remesa"}, .texto_remesa = "(" & remesa & ") " & cod})
            Dim grid = Buscar(Of DataGridView)(frm, "dtg_desglose_remesa")
            Assert.Equal(2, grid.Rows.Count)
            ' Documento de la remesa: libro Excel y PDF en Control_Calidad\Remesas.
            Clic(Buscar(Of Button)(frm, "bt_remesa_pdf"))
            Assert.True(d.Textos.Any(Function(t) t.Contains("Excel generado correctamente")), String.Join(" / ", d.Textos))
            ' The document name is the same "(id) code" text used to select the remesa, in the
            ' folder EndRemesaPlantillaConsultas gives.
            Assert.True(IO.File.Exists(IO.Path.Combine(EndRemesaPlantillaConsultas.RutaDirRemesas, "(" & remesa & ") " & cod & ".xlsx")))
            ' Cambiar de remesa el Rx de la primera unión.
            grid.ClearSelection()
            grid.Rows(0).Selected = True
            ' The id is read from the grid rather than assumed, since the row order is the form's.
            Dim idUnionMovida = CInt(grid.Rows(0).Cells("id_union").Value)
            ' The END button (3) must be pressed with the row selected for the move to act on that
            ' row's Rx.
            Clic(Buscar(Of Button)(Buscar(Of GroupBox)(frm, "gb_tipos_end"), "(3)"))
            Clic(Buscar(Of Button)(frm, "bt_cambiar_de_remesa"))
            Dim cambiar = Application.OpenForms.OfType(Of Cambiar_remesa)().Single()
            Buscar(Of TextBox)(cambiar, "txt_remesa").Text = "(" & otra & ") OTRA" & o.Nombre
            Clic(Buscar(Of Button)(cambiar, "bt_cambiar_remesa"))
            Esperar(Function() d.Textos.Any(Function(t) t.Contains("Proceso realizado")))
            Assert.True(d.Textos.Any(Function(t) t.Contains("Proceso realizado")), String.Join(" / ", d.Textos))
            ' The only live link of the moved union now points to the other remesa.
            Assert.Equal(CLng(otra), Bd.Escalar("SELECT ri.id_end_remesa FROM gstpr_wm_end_requeridos_r_i ri JOIN gstpr_wm_end_requeridos r USING (id_end_requerido) WHERE ri.f_eliminar IS NULL AND r.id_union=@p0", idUnionMovida))
            frm.Close()
        End Using
        ' La tercera unión, soldada, entra en OTRA (de hace 6 días) desde Ensayos y se rechaza con vuelta a producción.
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_produccion_union (id_union, soldador1) VALUES (@p0, @p1)", o.Uniones(2), o.Asunto)
        ' Characteristic 87 of the other remesa gets a value six days before today.
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_end_remesa (id_end_remesa, id_caracteristica, id_valor, valor) VALUES (@p0, 87, 0, @p1)", otra, Now.AddDays(-6).ToString("yyyy-MM-dd"))
        Dim inf = Nuevo("INSERT INTO gstpr_wm_end_informes (cod_end_informe, id_asunto) VALUES (@p0, @p1)", "INF" & o.Nombre, o.Asunto)
        Using d As New Dialogos()
            Dim ens = AbrirEnsayos(o)
            ' Union index 2 with END 3, then added to the other remesa through the search box.
            SeleccionarUnionesYEnd(ens, o, 3, 2)
            Buscar(Of TextBox)(G(ens, "gb_remesas"), "id_end_remesa").Text = "(" & otra & ") OTRA" & o.Nombre
            Clic(Buscar(Of Button)(G(ens, "gb_remesas"), "bt_añadir_a_remesa"))
            Esperar(Function() d.Textos.Count > 0)
            Buscar(Of TextBox)(G(ens, "gb_informes"), "id_end_informe").Text = "(" & inf & ") INF" & o.Nombre
            Clic(Buscar(Of Button)(G(ens, "gb_informes"), "bt_añadir_resultado"))
            Clic(Buscar(Of Button)(G(ens, "gb_resultado"), "bt_rechazado"))
            ' Pressing the RF button of the Obra's sector answers the rejection; with the default
            ' Yes answer the union goes back to production, which the message check confirms.
            Clic(Buscar(Of Button)(G(ens, "gb_resultado"), o.SectorRx & "_rf"))
            Assert.True(d.Textos.Any(Function(t) t.Contains("supone volver a pasar por produccion")), String.Join(" / ", d.Textos))
            ens.Close()
            ' La remesa muestra el soldador de la soldadura ensayada y, con un informe vinculado, no se borra.
            Dim frm = AbrirForm(New End_Remesa With {._asunto = o.Asunto, ._auth_id = Auth, ._id_cliente = "0", .texto_remesa = "(" & otra & ") OTRA" & o.Nombre})
            Dim grid = Buscar(Of DataGridView)(frm, "dtg_desglose_remesa")
            ' The Soldador column shows the cod_soldador of the employee named in soldador1.
            Assert.Equal("W" & o.Asunto, Convert.ToString(grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id_union").Value) = o.Uniones(2)).Cells("Soldador").Value))
            ' bt_remesa_buscar is the delete action (the REM test deletes through it); here it
            ' must refuse because an informe is linked.
            Clic(Buscar(Of Button)(frm, "bt_remesa_buscar"))
            Assert.Contains("tiene informes vinculados", d.Textos.Last())
            frm.Close()
        End Using
        ' f_eliminar still null confirms the refusal did not soft-delete the remesa.
        Assert.True(IsDBNull(Bd.Escalar("SELECT f_eliminar FROM gstpr_wm_end_remesas WHERE id_end_remesa=@p0", otra)))
        ' La cuarta y la quinta unión, soldadas, entran en la remesa Rx desde Marcaje END («Añadir a remesa»; menú de fila «Marcar y enviar a remesa»),
        ' vuelven a producción en End_Remesa y conservan su soldador.
        For Each u In o.Uniones.Skip(3)
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_produccion_union (id_union, soldador1, fecha_soldado) VALUES (@p0, @p1, NOW())", u, o.Asunto)
        Next
        ' A 100 % Rx requirement for the Asunto, which the marcaje form offers in cboEndPct100.
        Bd.Ejecutar("INSERT INTO dodom_especificacion_porcentaje_end (id_asunto, id_end, porcentaje) VALUES (@p0, 3, 100)", o.Asunto)
        Using d As New Dialogos()
            ' Every modal the marcaje flow opens is confirmed with its Aceptar button.
            d.AlAbrir = Sub(f) Buscar(Of Button)(f, "Aceptar").PerformClick()
            Dim marcaje = AbrirForm(New PorcentajeEnd_Marcaje With {._asunto = o.Asunto, ._auth_id = Auth, ._id_cliente = 1, ._permisos = New ArrayList()})
            ' Loading runs in the background; waiting for _cargando to drop and for the combo to
            ' have more than one item ensures the choices exist before they are used.
            Esperar(Function() Not Campo(Of Boolean)(marcaje, "_cargando") AndAlso Campo(Of ComboBox)(marcaje, "cboEndPct100").Items.Count > 1)
            Clic(Campo(Of Button)(marcaje, "btCargarDetalle"))
            Dim det = Campo(Of DataGridView)(marcaje, "dgvDetalle")
            ' The detail grid only counts as ready once it has rows and no load is running.
            Esperar(Function() det.Rows.Count > 0 AndAlso Not Campo(Of Boolean)(marcaje, "_cargando"))
            Campo(Of ComboBox)(marcaje, "cboEndPct100").SelectedItem = "Rx"
            ' The private refresh method is invoked by reflection with the remesa id, making that
            ' remesa the target for the next two actions.
            marcaje.GetType().GetMethod("RefrescarComboRemesaMarcaje", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(marcaje, New Object() {remesa})
            det.ClearSelection()
            det.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id_union").Value) = o.Uniones(3)).Selected = True
            Clic(Campo(Of Button)(marcaje, "btAnadirSeleccionRemesa"))
            ' Passing 1 as the timeout on a condition that is never true makes a fixed one-second
            ' pause while messages are pumped, letting the reload that follows processing start
            ' before _cargando is checked.
            Esperar(Function() d.Textos.Any(Function(t) t.Contains("1 procesada(s)")))
            Esperar(Function() False, 1)
            Esperar(Function() Not Campo(Of Boolean)(marcaje, "_cargando"))
            ' After the reload the grid rows are new objects, so the selection is rebuilt from
            ' id_union.
            det.ClearSelection()
            det.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id_union").Value) = o.Uniones(4)).Selected = True
            ' The context menu item is clicked directly, without opening the menu, to mark and
            ' send union 4 in one step.
            Campo(Of ContextMenuStrip)(marcaje, "_ctxDetalle").Items("mnuMarcarYRemesa").PerformClick()
            Esperar(Function() d.Textos.Any(Function(t) t.Contains("enviado a remesa")))
            Assert.True(d.Textos.Any(Function(t) t.Contains("1 procesada(s)")) AndAlso d.Textos.Any(Function(t) t.Contains("enviado a remesa")), String.Join(" / ", d.Textos))
            marcaje.Close()
            For Each u In o.Uniones.Skip(3)
                ' A fresh End_Remesa for each union, so each rejection starts from the remesa's
                ' current state.
                Dim frm = AbrirForm(New End_Remesa With {._asunto = o.Asunto, ._auth_id = Auth, ._id_cliente = "0", .texto_remesa = "(" & remesa & ") " & cod})
                Dim grid = Buscar(Of DataGridView)(frm, "dtg_desglose_remesa")
                grid.ClearSelection()
                grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id_union").Value) = u).Selected = True
                Clic(Buscar(Of Button)(Buscar(Of GroupBox)(frm, "gb_tipos_end"), "(3)"))
                Buscar(Of TextBox)(G(frm, "gb_informes"), "id_end_informe").Text = "(" & inf & ") INF" & o.Nombre
                Clic(Buscar(Of Button)(G(frm, "gb_informes"), "bt_añadir_resultado"))
                Clic(Buscar(Of Button)(G(frm, "gb_resultado"), "bt_rechazado"))
                ' Cleared after the rechazado click so the wait matches only the message from this
                ' union's RF.
                d.Textos.Clear()
                Clic(Buscar(Of Button)(G(frm, "gb_resultado"), o.SectorRx & "_rf"))
                Esperar(Function() d.Textos.Any(Function(t) t.Contains("supone volver a pasar por produccion")))
                Assert.True(d.Textos.Any(Function(t) t.Contains("supone volver a pasar por produccion")), String.Join(" / ", d.Textos))
                frm.Close()
            Next
            Dim remesaFrm = AbrirForm(New End_Remesa With {._asunto = o.Asunto, ._auth_id = Auth, ._id_cliente = "0", .texto_remesa = "(" & remesa & ") " & cod})
            Dim filas = Buscar(Of DataGridView)(remesaFrm, "dtg_desglose_remesa").Rows.Cast(Of DataGridViewRow)()
            ' Both unions sent back to production still show "W" plus the Asunto id as welder,
            ' joined in union order.
            Assert.Equal("W" & o.Asunto & "|W" & o.Asunto, String.Join("|", o.Uniones.Skip(3).Select(Function(u) Convert.ToString(filas.First(Function(r) CInt(r.Cells("id_union").Value) = u).Cells("Soldador").Value))))
            remesaFrm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J47_Mantener_informes()
        ' One union, used only to link a required END when the linked remesa button is checked.
        Dim o As New Obra("J47", 1)
        Dim lab = Nuevo("INSERT INTO gstpr_calidad_laboratorios (laboratorio, abreviatura) VALUES (@p0, 'TUV')", "LAB" & o.Nombre)
        Dim cod = "INF-" & o.Nombre
        Using d As New Dialogos()
            ' Each input box is answered with the informe code; the creation prompt is the one
            ' expected.
            d.AlAbrir = Sub(f) InputBoxResponder(f, cod)
            Dim frm = AbrirForm(New End_Informe With {._asunto = o.Asunto, ._auth_id = Auth, ._id_cliente = "0", .texto_informe = ""})
            Elegir(frm, "LAB" & o.Nombre)
            Clic(Buscar(Of Button)(frm, "bt_informe"))
            Assert.True(d.Textos.Any(Function(t) t.Contains("Se ha creado el informe " & cod)), String.Join(" / ", d.Textos))
            frm.Close()
        End Using
        Dim idInforme = CInt(Bd.Escalar("SELECT id_end_informe FROM gstpr_wm_end_informes WHERE f_eliminar IS NULL AND id_asunto=@p0 AND cod_end_informe=@p1", o.Asunto, cod))
        ' The characteristic 90 row the form wrote holds the laboratory id in id_valor and its
        ' name in valor, read by the next two queries.
        Assert.Equal(CLng(lab), Bd.Escalar("SELECT id_valor FROM gstpr_wm_datos_caracteristicas_end_informe WHERE f_eliminar IS NULL AND id_caracteristica=90 AND id_end_informe=@p0", idInforme))
        Assert.Equal("LAB" & o.Nombre, CStr(Bd.Escalar("SELECT valor FROM gstpr_wm_datos_caracteristicas_end_informe WHERE f_eliminar IS NULL AND id_caracteristica=90 AND id_end_informe=@p0", idInforme)))
        ' PDF del informe al servidor SFTP y de vuelta al verlo. El diálogo de fichero queda fuera: se sube el
        ' PDF elegido con el tipo que el botón pasa al gestor documental, como hace subir_documento tras el diálogo.
        Dim pdf = IO.Path.Combine(IO.Path.GetTempPath(), cod & ".pdf")
        ' A tiny text file with a PDF header line is enough for the upload and download
        ' comparison.
        IO.File.WriteAllText(pdf, "%PDF-1.4 " & cod)
        Using d As New Dialogos()
            Dim frm = AbrirForm(New End_Informe With {._asunto = o.Asunto, ._auth_id = Auth, ._id_cliente = "0", .texto_informe = "(" & idInforme & ") " & cod})
            ' The button's Tag is the file type the form hands to GestorDocumental, so the upload
            ' goes through the same type as the button would.
            Dim tipo = Buscar(Of Button)(frm, "bt_informe_pdf").Tag
            Dim idUpload As Integer
            ' El PDF sigue abierto en un visor (solo lectura) y la subida se hace igual.
            Using visor = IO.File.OpenRead(pdf)
                idUpload = New GestorDocumental(o.Asunto.ToString(), Auth, "0", tipo).subir_documento_archivo(pdf, New Hashtable From {{"id_end_informe", idInforme}}, 1)
            End Using
            Assert.Equal(CLng(idUpload), Bd.Escalar("SELECT id_upload FROM wm_uploads_informes_laboratorio WHERE id_end_informe=@p0", idInforme))
            ' Si la tabla del tipo rechaza la fila, la subida no se da por buena.
            Assert.ThrowsAny(Of Exception)(Function() New GestorDocumental(o.Asunto.ToString(), Auth, "0", tipo).subir_documento_archivo(pdf, New Hashtable From {{"id_end_informe", "x"}}, 1))
            Dim local = IO.Path.Combine("C:\Gestor_Documental\Descargas\", idUpload & ".pdf")
            ' The download target is removed first so the comparison can only pass on a fresh
            ' download by the visor button.
            If IO.File.Exists(local) Then IO.File.Delete(local)
            Clic(Buscar(Of Button)(frm, "bt_informe_visor"))
            Assert.Equal(IO.File.ReadAllText(pdf), IO.File.ReadAllText(local))
            ' Al elegir el informe en la caja, la remesa vinculada sale como botón en la pantalla.
            Dim remesa = Nuevo("INSERT INTO gstpr_wm_end_remesas (cod_end_remesa, id_asunto) VALUES (@p0, @p1)", "REM" & o.Nombre, o.Asunto)
            Dim requerido = Nuevo("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end) VALUES (@p0, 1)", o.Uniones(0))
            Bd.Ejecutar("INSERT INTO gstpr_wm_end_requeridos_r_i (id_end_requerido, id_end_remesa, id_end_informe) VALUES (@p0, @p1, @p2)", requerido, remesa, idInforme)
            ' Blanking the text first makes the next assignment a real change, so the box reloads
            ' even though the text is the same as at opening.
            Buscar(Of TextBox)(frm, "id_end_informe").Text = ""
            Buscar(Of TextBox)(frm, "id_end_informe").Text = "(" & idInforme & ") " & cod
            ' The linked remesa appears as a button named with the remesa id and showing its code.
            Assert.Equal("REM" & o.Nombre, Buscar(Of Button)(frm, remesa.ToString()).Text)
            frm.Close()
        End Using
        ' Trasmital: un PDF llegado por correo (cuenta del asunto) se vincula a un informe nuevo con el código y la fecha de su nombre.
        Dim cuenta = Nuevo("INSERT INTO DodoM_mail_configuracion_descarga (id_asunto, cuenta_mail_solvirel, id_tipo_fichero) VALUES (@p0, @p1, 70)", o.Asunto, "lab" & o.Asunto & "@jalnovio.local")
        ' Account and downloaded mail for the Asunto, with is_completo 1, so their attachments are
        ' offered by bt_descargar_mail.
        Dim uid = Nuevo("INSERT INTO DodoM_mail_uids_email_descargados (id_cuenta_mail_solvirel, cod_list_uid, is_completo) VALUES (@p0, @p1, 1)", cuenta, "UID" & o.Asunto)
        ' Otro PDF llegado antes, cuya casilla desmarca el usuario: no se crea su informe.
        Dim upOtro = Nuevo("INSERT INTO uploads (nombre_fichero, extension, id_tipo_fichero) VALUES (@p0, 'pdf', 70)", "OTRO" & o.Asunto & "-20261202")
        Dim hashOtro = Nuevo("INSERT INTO DodoM_mail_uids_email_hash_files (nombre_file, id_list_uid, id_tipo_fichero, is_gestionado, id_upload, extension) VALUES (@p0, @p1, 70, 0, @p2, 'pdf')", "OTRO" & o.Asunto & "-20261202.pdf", uid, upOtro)
        Dim upMail = Nuevo("INSERT INTO uploads (nombre_fichero, extension, id_tipo_fichero) VALUES (@p0, 'pdf', 70)", "MAIL" & o.Asunto & "-20261201")
        Dim hashFile = Nuevo("INSERT INTO DodoM_mail_uids_email_hash_files (nombre_file, id_list_uid, id_tipo_fichero, is_gestionado, id_upload, extension) VALUES (@p0, @p1, 70, 0, @p2, 'pdf')", "MAIL" & o.Asunto & "-20261201.pdf", uid, upMail)
        Using d As New Dialogos()
            Dim frm = AbrirForm(New End_Informe With {._asunto = o.Asunto, ._auth_id = Auth, ._id_cliente = "0", .texto_informe = ""})
            Elegir(frm, "LAB" & o.Nombre)
            Clic(Buscar(Of Button)(frm, "bt_descargar_mail"))
            Dim ficheros = Buscar(Of DataGridView)(frm, "dtg_ficheros")
            Assert.Equal(2, ficheros.Rows.Count)
            Dim filaOtro = ficheros.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("nombre_file").Value).StartsWith("OTRO")).Index
            ' OnCellClick on the new_informe column of the OTRO row clears its tick, as a user
            ' click would; the row index comes from the grid, not an assumed order.
            GetType(DataGridView).GetMethod("OnCellClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ficheros, New Object() {New DataGridViewCellEventArgs(ficheros.Columns("new_informe").Index, filaOtro)})
            Clic(Buscar(Of Button)(frm, "bt_gestionar"))
            ' Handling runs in the background; the wait ends when the informe coded "MAIL" plus
            ' the Asunto id is linked to its upload, with a 10-second limit.
            Esperar(Function() CLng(Bd.Escalar("SELECT COUNT(*) FROM wm_uploads_informes_laboratorio l JOIN gstpr_wm_end_informes i USING (id_end_informe) WHERE i.id_asunto=@p0 AND i.cod_end_informe=@p1 AND l.id_upload=@p2", o.Asunto, "MAIL" & o.Asunto, upMail)) = 1, 10)
            frm.Close()
        End Using
        Assert.Equal(1L, Bd.Escalar("SELECT COUNT(*) FROM wm_uploads_informes_laboratorio l JOIN gstpr_wm_end_informes i USING (id_end_informe) WHERE i.id_asunto=@p0 AND i.cod_end_informe=@p1 AND l.id_upload=@p2", o.Asunto, "MAIL" & o.Asunto, upMail))
        ' The handled attachment is flagged, while the unticked one keeps is_gestionado "0" and
        ' gets no informe.
        Assert.Equal("1", CStr(Bd.Escalar("SELECT is_gestionado FROM DodoM_mail_uids_email_hash_files WHERE id_hash_file=@p0", hashFile)))
        Assert.Equal(0L, Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_end_informes WHERE id_asunto=@p0 AND cod_end_informe=@p1", o.Asunto, "OTRO" & o.Asunto))
        Assert.Equal("0", CStr(Bd.Escalar("SELECT is_gestionado FROM DodoM_mail_uids_email_hash_files WHERE id_hash_file=@p0", hashOtro)))
    End Sub

    <Fact>
    Public Sub J48_Homologacion_de_soldador()
        ' No unions: the homologation needs only an employee and a WPS.
        Dim o As New Obra("J48", 0)
        ' WpsPreparado gives a WPS with one GTAW combination and its capacity template, the source
        ' of the capacity expected below.
        Dim w = WpsPreparado(o)
        Bd.Ejecutar("INSERT INTO empleados (cod_empleado, apellidos, nombre, cod_soldador) VALUES (@p0, 'SOLDADOR', @p1, @p2)", o.Asunto, o.Nombre, "S" & o.Asunto)
        Using d As New Dialogos()
            Dim frm = AbrirForm(New HomologacionSoldadoresForm(o.Asunto, Auth, "0"))
            Clic(Buscar(Of Button)(frm, "Nueva homologación"))
            ' Escape vacía la búsqueda: lo que se teclea después, sin salir del cuadro, busca solo eso.
            Dim selSold = Campo(Of SelectorLista)(frm, "selSoldadorAsist")
            Dim tbSold = Campo(Of TextBox)(selSold, "_tb")
            ' Escape goes through the protected OnKeyDown, as a key press would, to clear the
            ' search text.
            GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(tbSold, {New KeyEventArgs(Keys.Escape)})
            ' Setting SelectedText types at the caret without leaving the box; the list must then
            ' show matches for just that text.
            tbSold.SelectedText = "S" & o.Asunto
            Assert.NotEqual(0, Campo(Of ListBox)(selSold, "_lbx").Items.Count)
            ' The selection is made by id on the SelectorLista itself, whatever the filtered list
            ' shows.
            Campo(Of SelectorLista)(frm, "selSoldadorAsist").SeleccionarPorId(o.Asunto)
            Campo(Of SelectorLista)(frm, "selWpsAsist").SeleccionarPorId(w)
            Clic(Campo(Of Button)(frm, "btnGuardarHomolog"))
            ' Una homologación nueva, con fecha de hoy (no la de la fila que estaba en pantalla).
            Dim idHom = CInt(Bd.Escalar("SELECT id_homologacion FROM DodoM_HomologacionSoldadores WHERE f_eliminar IS NULL AND cod_empleado=@p0 AND id_wps=@p1 AND e_crear=@p2 AND f_homologacion=CURDATE()", o.Asunto, w, Auth))
            ' Las capacidades salen de la plantilla del WPS y se ven en la rejilla de la derecha.
            Assert.Equal(1L, Bd.Escalar("SELECT COUNT(*) FROM DodoM_HomologacionSoldadores_capacidad WHERE f_eliminar IS NULL AND id_homologacion=@p0 AND proceso='GTAW' AND id_wps_origen=@p1", idHom, w))
            ' One capacity row for one template line.
            Assert.Equal(1, Campo(Of DataGridView)(frm, "dgvCapacidades").Rows.Count)
            ' The default Yes answers the confirmation, and the recorded text carries the
            ' homologation id.
            Clic(Buscar(Of Button)(frm, "Dar de baja"))
            Assert.True(d.Textos.Any(Function(t) t.Contains("Dar de baja homologacion " & idHom)), String.Join(" / ", d.Textos))
            ' Dar de baja is a soft delete: the row stays with f_eliminar set.
            Assert.False(IsDBNull(Bd.Escalar("SELECT f_eliminar FROM DodoM_HomologacionSoldadores WHERE id_homologacion=@p0", idHom)))
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub J49_Catalogo_WPS_y_combinaciones_hash()
        Dim o As New Obra("J49", 0)
        Dim espec = Nuevo("INSERT INTO gstpr_wm_uniones_especificacion (cod_especificacion) VALUES (@p0)", "ESP" & o.Nombre)
        Dim wps = Nuevo("INSERT INTO gstpr_calidad_wps (procedimiento) VALUES (@p0)", "WPS" & o.Nombre)
        ' La plantilla no se copia a la homologación que haya seleccionada en la otra pestaña.
        Using d As New Dialogos(Function(t) If(t.Contains("¿Copiar la plantilla"), DialogResult.No, DialogResult.Yes))
            Dim frm = AbrirForm(New HomologacionSoldadoresForm(o.Asunto, Auth, "0"))
            ' Tab index 1 is the WPS catalog; setting CurrentCell on the WPS row is what makes the
            ' form load that WPS.
            Campo(Of TabControl)(frm, "tabMain").SelectedIndex = 1
            Dim grid = Campo(Of DataGridView)(frm, "dgvWpsCat")
            grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id_wps").Value) = wps).Cells("id_wps")
            Campo(Of TextBox)(frm, "txtEsp1Cat").Text = "3"
            ' The comma is taken as the decimal separator, as the stored "12.500" shows.
            Campo(Of TextBox)(frm, "txtEsp2Cat").Text = "12,5"
            Clic(Campo(Of Button)(frm, "btnGuardarDatosWps"))
            ' Combinación proceso / especificación / tipo de unión / material → este WPS.
            Clic(Campo(Of Button)(frm, "btnHashNuevaInline"))
            Campo(Of SelectorLista)(frm, "selHashEspec").SeleccionarPorId(espec)
            Campo(Of SelectorLista)(frm, "selHashTipo").SeleccionarPorId(o.TipoUnion)
            Campo(Of SelectorLista)(frm, "selHashMaterial").SeleccionarPorId(o.Material)
            Clic(Campo(Of Button)(frm, "btnHashGuardarInline"))
            ' Generar plantilla builds the capacity template from the WPS's combinations; the
            ' final query expects one GTAW line.
            Clic(Buscar(Of Button)(frm, "Generar plantilla"))
            frm.Close()
        End Using
        ' The thickness columns keep three decimals, so 3 and 12,5 read back as "3.000/12.500".
        Assert.Equal("3.000/12.500", Bd.Escalar("SELECT CONCAT(espesor1, '/', espesor2) FROM gstpr_calidad_wps WHERE id_wps=@p0", wps))
        Assert.Equal(1L, Bd.Escalar("SELECT COUNT(*) FROM DodoM_combinaciones_wps_hash WHERE f_eliminar IS NULL AND id_wps=@p0 AND id_especificacion=@p1 AND id_tipo_union=@p2 AND id_materiales=@p3 AND proceso_soldadura='GTAW'", wps, espec, o.TipoUnion, o.Material))
        Assert.Equal(1L, Bd.Escalar("SELECT COUNT(*) FROM gstpr_calidad_wps_capacidad_plantilla WHERE f_eliminar IS NULL AND id_wps=@p0 AND proceso='GTAW'", wps))
    End Sub

    <Fact>
    Public Sub J50_Rechazos_de_soldadores()
        Dim o As New Obra("J50", 2)
        ' WDUMP del asunto (histórico): la soldadura 5 del soldador W50 se rechazó (5R1) y la 6 se aceptó.
        Dim tabla = "DodoM_import_" & o.Nombre.ToLowerInvariant().Replace("-", "_") & "_wdump_csv"
        Bd.Ejecutar("CREATE TABLE " & tabla & " (id_desglose_csv BIGINT AUTO_INCREMENT PRIMARY KEY, id_fichero BIGINT NOT NULL, ISO_Number TEXT, Weld_No TEXT, Welder TEXT, Weld_Type TEXT, Weld_Cat TEXT, Weld_Date TEXT, RT_Report TEXT)")
        ' The import file row ties the WDUMP table to the Asunto; its id goes in every row's
        ' id_fichero.
        Dim fichero = Nuevo("INSERT INTO dodoM_import_ficheros (id_tipo_fichero, id_asunto, cod_fichero_csv) VALUES (1, @p0, 'WDUMP')", o.Asunto)
        ' Weld 5 appears once plain and once as 5R1, weld 6 only plain; the detail must list weld
        ' 5 for W50, as the comment above says.
        For Each w In {"5", "5R1", "6"}
            Bd.Ejecutar("INSERT INTO " & tabla & " (id_fichero, ISO_Number, Weld_No, Welder, Weld_Type, Weld_Cat, Weld_Date, RT_Report) VALUES (@p0, @p1, @p2, 'W50', 'BW', 'F', '2026-05-04', @p3)", fichero, "ISO" & o.Nombre, w, "RT-" & w)
        Next
        ' BD (desde el corte): el Rx de la unión 2, soldada por S50, rechazado en un informe.
        Bd.Ejecutar("INSERT INTO empleados (cod_empleado, apellidos, nombre, cod_soldador) VALUES (@p0, 'SOLDADOR', @p1, 'S50')", o.Asunto, o.Nombre)
        ' Union 2 (cod_union "2") welded by the S50 employee, rejected with resultado 2 on its
        ' sector in a closed link to the informe.
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_produccion_union (id_union, soldador1, fecha_soldado) VALUES (@p0, @p1, '2026-09-01')", o.Uniones(1), o.Asunto)
        Dim req = Nuevo("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, liberado) VALUES (@p0, 3, '0')", o.Uniones(1))
        Dim inf = Nuevo("INSERT INTO gstpr_wm_end_informes (cod_end_informe, id_asunto, f_crear) VALUES (@p0, @p1, '2026-09-10')", "INF" & o.Nombre, o.Asunto)
        Dim ri = Nuevo("INSERT INTO gstpr_wm_end_requeridos_r_i (id_end_requerido, id_end_informe, cerrado) VALUES (@p0, @p1, '1')", req, inf)
        Bd.Ejecutar("INSERT INTO gstpr_wm_end_sectores (id_end_requerido, id_end_requerido_r_i, id_sector_rx, resultado) VALUES (@p0, @p1, @p2, 2)", req, ri, o.SectorRx)
        ' El Rx de la unión 1, soldada por S50, rechazado en el mismo informe con «volver a pasar por producción»:
        ' su producción queda eliminada y la viva, la que crea el programa, en blanco.
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_produccion_union (id_union, soldador1, fecha_soldado, f_eliminar) VALUES (@p0, @p1, '2026-09-02', NOW())", o.Uniones(0), o.Asunto)
        Bd.Ejecutar("INSERT INTO gstpr_wm_datos_produccion_union (id_union, f_crear) VALUES (@p0, NOW())", o.Uniones(0))
        Dim req1 = Nuevo("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, liberado) VALUES (@p0, 3, '0')", o.Uniones(0))
        Bd.Ejecutar("INSERT INTO gstpr_wm_end_sectores (id_end_requerido, id_end_requerido_r_i, id_sector_rx, resultado) VALUES (@p0, @p1, @p2, 2)", req1, Nuevo("INSERT INTO gstpr_wm_end_requeridos_r_i (id_end_requerido, id_end_informe, cerrado) VALUES (@p0, @p1, '1')", req1, inf), o.SectorRx)
        Dim ruta = IO.Path.Combine(IO.Path.GetTempPath(), o.Nombre & "_rechazos.xlsx")
        ' Removing any earlier file lets File.Exists prove the export wrote it.
        If IO.File.Exists(ruta) Then IO.File.Delete(ruta)
        Using d As New Dialogos()
            ' The save dialog that the Excel button opens gets the temp path typed in and Save
            ' pressed.
            d.AlAbrir = Sub(f) GuardarComo(f, ruta)
            Dim frm = AbrirForm(New RechazosSoldadoresForm(o.Asunto, Auth, 0))
            Clic(Campo(Of Button)(frm, "_btnGenerar"))
            ' The generate button is disabled while the summary runs, so its coming back enabled
            ' marks the end.
            Esperar(Function() Campo(Of Button)(frm, "_btnGenerar").Enabled)
            Dim estado = Campo(Of Label)(frm, "_lblEstado").Text
            Assert.True(estado.Contains("Resumen listo"), estado & " / " & String.Join(" / ", d.Textos))
            ' _dtFull is the full detail table; its fuente, soldador and weld columns identify
            ' each rejection.
            Dim detalle = Campo(Of DataTable)(frm, "_dtFull")
            Assert.Contains(detalle.Rows.Cast(Of DataRow)(), Function(r) CStr(r("fuente")) = "WDUMP" AndAlso CStr(r("soldador")) = "W50" AndAlso CStr(r("weld")) = "5")
            Assert.Contains(detalle.Rows.Cast(Of DataRow)(), Function(r) CStr(r("fuente")) = "BD" AndAlso CStr(r("soldador")) = "S50" AndAlso CStr(r("weld")) = "2")
            Assert.Contains(detalle.Rows.Cast(Of DataRow)(), Function(r) CStr(r("fuente")) = "BD" AndAlso CStr(r("soldador")) = "S50" AndAlso CStr(r("weld")) = "1")
            ' Excel: hoja Detalle y hojas de resumen por soldador, en la ruta elegida en el diálogo.
            Clic(Campo(Of Button)(frm, "_btnExcel"))
            Assert.True(IO.File.Exists(ruta), String.Join(" / ", d.Textos))
            ' The status label starts with "Excel: " and the chosen file name once the export
            ' ends.
            Assert.StartsWith("Excel: " & IO.Path.GetFileName(ruta), Campo(Of Label)(frm, "_lblEstado").Text)
            frm.Close()
        End Using
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Reglas y caminos de error de los trabajos
    ' ---------------------------------------------------------------------------------------

    <Fact>
    Public Sub Ensayos_avisos_y_rechazo_por_sector_con_vuelta_a_produccion()
        ' One union with a live production row, whose id is kept to check later that the rejection
        ' soft-deletes it.
        Dim o As New Obra("ENS", 1)
        Dim remesa = Nuevo("INSERT INTO gstpr_wm_end_remesas (cod_end_remesa, id_asunto) VALUES (@p0, @p1)", "REM" & o.Nombre, o.Asunto)
        Dim informe = Nuevo("INSERT INTO gstpr_wm_end_informes (cod_end_informe, id_asunto) VALUES (@p0, @p1)", "INF" & o.Nombre, o.Asunto)
        Dim produccion = Nuevo("INSERT INTO gstpr_wm_datos_produccion_union (id_union, soldador1, fecha_soldado) VALUES (@p0, '1', NOW())", o.Uniones(0))
        Using d As New Dialogos()
            Dim frm = AbrirEnsayos(o)
            ' Nada elegido: marcar se cancela.
            Clic(Buscar(Of Button)(G(frm, "gb_tipos_end"), "bt_marcar"))
            Esperar(Function() d.Textos.Count > 0)
            Assert.Contains("No hay nada seleccionado. Proceso cancelado", d.Textos.Last())
            SeleccionarUnionesYEnd(frm, o, 3, 0)
            ' Añadir a remesa sin remesa elegida.
            Clic(Buscar(Of Button)(G(frm, "gb_remesas"), "bt_añadir_a_remesa"))
            ' Count above 1 waits for the second message, not the first one already recorded.
            Esperar(Function() d.Textos.Count > 1)
            Assert.Contains("No ha seleccionado ningna remesa. Proceso cancelado", d.Textos.Last())
            ' Resultado sin informe elegido.
            Clic(Buscar(Of Button)(G(frm, "gb_informes"), "bt_añadir_resultado"))
            ' The result panel is opened without an informe chosen, so accepting is refused.
            Clic(Buscar(Of Button)(G(frm, "gb_resultado"), "1_btaceptado"))
            Assert.Contains("No ha seleccionado ningún informe. Proceso cancelado", d.Textos.Last())
            ' % requerido con un material a 0.
            Dim cuadro = G(frm, "tlp_porcentaje_end")
            For Each caja In {"tb_p_req_ac", "tb_p_req_aleado", "tb_p_req_inox"}
                ' A/C and aleado at 10 and inox at 0; saving inox with 0 is refused, and the final
                ' check confirms no percentage row was written at all.
                Buscar(Of TextBox)(cuadro, caja).Text = If(caja = "tb_p_req_inox", "0", "10")
            Next
            Clic(Buscar(Of Button)(cuadro, "bt_inox"))
            Assert.Contains("Faltan datos para poder guardar el porcentaje indicado", d.Textos.Last())
            ' En remesa y rechazado en un sector (RF): la unión vuelve a producción y el ensayo queda pendiente.
            Buscar(Of TextBox)(G(frm, "gb_remesas"), "id_end_remesa").Text = "(" & remesa & ") REM" & o.Nombre
            ' The union is added to the remesa without having been marked first.
            Clic(Buscar(Of Button)(G(frm, "gb_remesas"), "bt_añadir_a_remesa"))
            Esperar(Function() d.Textos.Last().Contains("Proceso realizado correctamente"))
            Buscar(Of TextBox)(G(frm, "gb_informes"), "id_end_informe").Text = "(" & informe & ") INF" & o.Nombre
            Clic(Buscar(Of Button)(G(frm, "gb_informes"), "bt_añadir_resultado"))
            Clic(Buscar(Of Button)(G(frm, "gb_resultado"), "bt_rechazado"))
            Clic(Buscar(Of Button)(G(frm, "gb_resultado"), o.SectorRx & "_rf"))
            Assert.True(d.Textos.Any(Function(t) t.Contains("supone volver a pasar por produccion")), String.Join(" / ", d.Textos))
            ' The last text says sectors remain to be released, so the rejection leaves the test
            ' pending.
            Assert.Contains("quedan sectores del ensayo por liberar", d.Textos.Last())
            ' Con permiso, los botones de la remesa y del informe abren sus ventanas con lo elegido.
            frm._permisos = New ArrayList From {"acceso_form_end_remesa", "acceso_form_end_informe"}
            Clic(Buscar(Of Button)(G(frm, "gb_remesas"), "bt_remesa"))
            Dim ventanaRemesa = Application.OpenForms.OfType(Of End_Remesa)().Single()
            ' The opened remesa grid has both an Rx column and an id_union column.
            Assert.Equal(2, Buscar(Of DataGridView)(ventanaRemesa, "dtg_desglose_remesa").Columns.Cast(Of DataGridViewColumn)().Count(Function(c) c.Name = "Rx" OrElse c.Name = "id_union"))
            ventanaRemesa.Close()
            Clic(Buscar(Of Button)(G(frm, "gb_informes"), "bt_informe"))
            Application.OpenForms.OfType(Of End_Informe)().Single().Close()
            frm.Close()
        End Using
        ' RF stores resultado 2 on the sector, the production row gets f_eliminar and the union's
        ' test state becomes 5.
        Assert.Equal("2", CStr(Bd.Escalar("SELECT s.resultado FROM gstpr_wm_end_sectores s JOIN gstpr_wm_end_requeridos r USING (id_end_requerido) WHERE s.f_eliminar IS NULL AND r.id_union=@p0 AND s.id_sector_rx=@p1", o.Uniones(0), o.SectorRx)))
        Assert.False(IsDBNull(Bd.Escalar("SELECT f_eliminar FROM gstpr_wm_datos_produccion_union WHERE id_datos_produccion_union=@p0", produccion)))
        Assert.Equal(5, CInt(Bd.Escalar("SELECT id_estado_ensayo FROM gstpr_wm_datos_estados_union WHERE f_eliminar IS NULL AND id_union=@p0", o.Uniones(0))))
        Assert.Equal(0L, Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_porcentajes_end WHERE id_asunto=@p0", o.Asunto))
    End Sub

    <Fact>
    Public Sub Remesas_permiso_nombre_CND_item_quitar_ensayo_historico_y_borrado()
        Dim o As New Obra("REM", 2)
        ' The code is built in the CND form; for Asunto 900005 the number part is 5 (900005 Mod
        ' 1000), giving "CND_95_RX_TUV_151226".
        Dim cod = "CND_9" & (o.Asunto Mod 1000) & "_RX_TUV_151226"
        Dim remesa = Nuevo("INSERT INTO gstpr_wm_end_remesas (cod_end_remesa, id_asunto) VALUES (@p0, @p1)", cod, o.Asunto)
        Dim lab = Nuevo("INSERT INTO gstpr_calidad_laboratorios (laboratorio, abreviatura) VALUES (@p0, 'TUV')", "LAB" & o.Nombre)
        Dim ventana = Nuevo("INSERT INTO gstpr_wm_end_ventanas (ventana_end) VALUES (@p0)", "V" & o.Nombre)
        ' Characteristics 85 to 88 get the remesa's code, laboratory, today's date and window,
        ' with id_valor where there is one.
        For Each c In {New Object() {85, remesa, cod}, New Object() {86, lab, "LAB" & o.Nombre}, New Object() {87, 0, Now.ToString("yyyy-MM-dd")}, New Object() {88, ventana, "V" & o.Nombre}}
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_end_remesa (id_end_remesa, id_caracteristica, id_valor, valor) VALUES (@p0, @p1, @p2, @p3)", remesa, c(0), c(1), c(2))
        Next
        Dim ri As New List(Of Integer)
        For Each u In o.Uniones
            Dim req = Nuevo("INSERT INTO gstpr_wm_end_requeridos (id_union, id_end, liberado) VALUES (@p0, 3, '0')", u)
            ' Link ids are kept by union order, so ri(0) is the first union's link checked at the
            ' end.
            ri.Add(Nuevo("INSERT INTO gstpr_wm_end_requeridos_r_i (id_end_requerido, id_end_remesa, cerrado) VALUES (@p0, @p1, '0')", req, remesa))
        Next
        Dim historico = "C:\Solvirel_dodom\Control_Calidad\Informes\Resumen_end_" & Now.ToString("yyyy-MM-dd") & "_historico.xlsx"
        Using d As New Dialogos()
            Dim nuevoCod = "CND_8" & (o.Asunto Mod 1000) & "_RX_TUV_151226"
            ' Each input box takes the next name: "REMESA LIBRE" for the first rename, which
            ' breaks the CND format, then the valid code; an extra box would find the queue empty
            ' and Dequeue would throw.
            Dim nombres As New Queue(Of String)({"REMESA LIBRE", nuevoCod})
            d.AlAbrir = Sub(f)
                            ' A modal with a DataGridView is the ITEM dialog; any other is treated
                            ' as an input box.
                            Dim items = Todos(Of DataGridView)(f).FirstOrDefault()
                            If items Is Nothing Then InputBoxResponder(f, nombres.Dequeue()) : Return
                            ' Diálogo ITEM de la remesa: código alfanumérico para el primer ensayo.
                            DirectCast(items.DataSource, DataTable).Rows(0)("cod_item") = "IT-" & o.Asunto
                            Buscar(Of Button)(f, "Guardar").PerformClick()
                        End Sub
            ' Sin permiso no se abre Cambiar remesa.
            Dim frm = AbrirForm(New End_Remesa With {._asunto = o.Asunto, ._auth_id = Auth, ._id_cliente = "0", .texto_remesa = "(" & remesa & ") " & cod})
            ' Without acceso_form_cambiar_remesa the button only shows a refusal naming that
            ' permission.
            Clic(Buscar(Of Button)(frm, "bt_cambiar_de_remesa"))
            Assert.Contains("No tiene permiso ""acceso_form_cambiar_remesa""", d.Textos.Last())
            ' Renombrar exige el formato CND.
            Clic(Buscar(Of Button)(frm, "bt_remesa_actualizar"))
            Assert.Contains("El nombre debe seguir el formato CND_correlativo_END_LAB_fecha", d.Textos.Last())
            ' Con la remesa elegida en la caja (carga fecha, laboratorio y ventana) se renombra.
            Dim caja = Buscar(Of TextBox)(frm, "id_end_remesa")
            ' Blanking then refilling the box forces the reload that brings in date, laboratory
            ' and window, which the rename needs.
            caja.Text = "" : caja.Text = "(" & remesa & ") " & cod
            Clic(Buscar(Of Button)(frm, "bt_remesa_actualizar"))
            Esperar(Function() d.Textos.Last().Contains("Se ha modificado la remesa"))
            ' The rename keeps the suffix and changes only the number part, from 9 to 8.
            Assert.Equal(nuevoCod, Bd.Escalar("SELECT cod_end_remesa FROM gstpr_wm_end_remesas WHERE id_end_remesa=@p0", remesa))
            ' ITEM alfanumérico de un ensayo de la remesa.
            Clic(Buscar(Of Button)(frm, "bt_cod_item"))
            Assert.Contains("ITEM guardados.", d.Textos.Last())
            Assert.Equal(1L, Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_end_requeridos r JOIN gstpr_wm_end_requeridos_r_i ri USING (id_end_requerido) WHERE ri.id_end_remesa=@p0 AND r.cod_item=@p1", remesa, "IT-" & o.Asunto))
            ' Quitar de la remesa el Rx sin informe (_X_) de la primera unión: vuelve a estado 2.
            Dim grid = Buscar(Of DataGridView)(frm, "dtg_desglose_remesa")
            grid.ClearSelection()
            Dim fila = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id_union").Value) = o.Uniones(0))
            ' Selecting the Rx cell of the first union's row names both the union and the END to
            ' remove.
            fila.Cells("Rx").Selected = True
            Clic(Buscar(Of Button)(frm, "bt_eliminar"))
            Esperar(Function() d.Textos.Last().Contains("ensayos de la remesa"))
            Assert.Contains("Se han eliminado 1 ensayos de la remesa", d.Textos.Last())
            ' One row left: the first union is out of the remesa and its test state returns to 2,
            ' as the end checks confirm.
            Assert.Equal(1, Buscar(Of DataGridView)(frm, "dtg_desglose_remesa").Rows.Count)
            ' Histórico de remesas del proyecto a Excel.
            Clic(Buscar(Of Button)(frm, "bt_historico"))
            ' The histórico is written to a fixed folder with today's date in its name, the path
            ' built before the Using.
            Esperar(Function() d.Textos.Last().Contains("Proceso terminado") OrElse d.Textos.Last().Contains("error"))
            Assert.Contains(nuevoCod, TextoXlsx(historico))
            ' Remesa de hoy: se puede borrar y sus ensayos quedan fuera de remesa.
            Clic(Buscar(Of Button)(frm, "bt_remesa_buscar"))
            ' Deleting today's remesa soft-deletes it and every link still in it, so no live link
            ' to it remains.
            Esperar(Function() d.Textos.Last().Contains("Se ha eliminado la remesa indicada"))
            frm.Close()
        End Using
        Assert.False(IsDBNull(Bd.Escalar("SELECT f_eliminar FROM gstpr_wm_end_requeridos_r_i WHERE id_end_requerido_r_i=@p0", ri(0))))
        Assert.Equal(2, CInt(Bd.Escalar("SELECT id_estado_ensayo FROM gstpr_wm_datos_estados_union WHERE f_eliminar IS NULL AND id_union=@p0", o.Uniones(0))))
        Assert.False(IsDBNull(Bd.Escalar("SELECT f_eliminar FROM gstpr_wm_end_remesas WHERE id_end_remesa=@p0", remesa)))
        Assert.Equal(0L, Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_end_requeridos_r_i WHERE f_eliminar IS NULL AND id_end_remesa=@p0", remesa))
    End Sub

    <Fact>
    Public Sub Informes_sin_laboratorio_nombre_repetido_no_borrables_renombrar_corregir_y_no_vincular()
        Dim o As New Obra("INF", 0)
        Dim lab = Nuevo("INSERT INTO gstpr_calidad_laboratorios (laboratorio, abreviatura) VALUES (@p0, 'TUV')", "LAB" & o.Nombre)
        Dim informe = Nuevo("INSERT INTO gstpr_wm_end_informes (cod_end_informe, id_asunto) VALUES (@p0, @p1)", "INF" & o.Nombre, o.Asunto)
        ' Characteristics 89 to 91 of the informe hold its code, laboratory and date.
        For Each c In {New Object() {89, informe, "INF" & o.Nombre}, New Object() {90, lab, "LAB" & o.Nombre}, New Object() {91, 0, "2026-12-01"}}
            Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_end_informe (id_end_informe, id_caracteristica, id_valor, valor) VALUES (@p0, @p1, @p2, @p3)", informe, c(0), c(1), c(2))
        Next
        Dim cuenta = Nuevo("INSERT INTO DodoM_mail_configuracion_descarga (id_asunto, cuenta_mail_solvirel, id_tipo_fichero) VALUES (@p0, @p1, 70)", o.Asunto, "lab" & o.Asunto & "@jalnovio.local")
        Dim uid = Nuevo("INSERT INTO DodoM_mail_uids_email_descargados (id_cuenta_mail_solvirel, cod_list_uid, is_completo) VALUES (@p0, @p1, 1)", cuenta, "UID" & o.Asunto)
        Dim up = Nuevo("INSERT INTO uploads (nombre_fichero, extension, id_tipo_fichero) VALUES (@p0, 'pdf', 70)", "OTRO" & o.Asunto)
        Dim hashFile = Nuevo("INSERT INTO DodoM_mail_uids_email_hash_files (nombre_file, id_list_uid, id_tipo_fichero, is_gestionado, id_upload, extension) VALUES (@p0, @p1, 70, 0, @p2, 'pdf')", "OTRO" & o.Asunto & ".pdf", uid, up)
        Using d As New Dialogos()
            ' One name per input box, in the order they open; the third is the new name for the
            ' rename.
            Dim nombres As New Queue(Of String)({"INF" & o.Nombre, "INF" & o.Nombre, "INF2" & o.Nombre})
            d.AlAbrir = Sub(f) InputBoxResponder(f, nombres.Dequeue())
            Dim frm = AbrirForm(New End_Informe With {._asunto = o.Asunto, ._auth_id = Auth, ._id_cliente = "0", .texto_informe = ""})
            ' Sin laboratorio elegido.
            Buscar(Of ComboBox)(frm, "cb_laboratorio").SelectedIndex = -1
            Clic(Buscar(Of Button)(frm, "bt_informe"))
            Assert.Contains("Datos incorrectos", d.Textos.Last())
            ' Mismo nombre que uno existente del asunto.
            Elegir(frm, "LAB" & o.Nombre)
            Clic(Buscar(Of Button)(frm, "bt_informe"))
            ' The name matches the informe created above for the same Asunto, so creation is
            ' refused.
            Assert.Contains("Existe un informe con el mismo nombre. Proceso cancelado", d.Textos.Last())
            Clic(Buscar(Of Button)(frm, "bt_informe_eliminar"))
            Assert.Contains("Actualmente no se pueden eliminar informes", d.Textos.Last())
            ' Renombrar el informe elegido en la caja (carga su laboratorio y fecha).
            Buscar(Of TextBox)(frm, "id_end_informe").Text = "(" & informe & ") INF" & o.Nombre
            Clic(Buscar(Of Button)(frm, "bt_informe_actualizar"))
            Esperar(Function() d.Textos.Last().Contains("Se ha modificado"))
            Assert.Equal("INF2" & o.Nombre, Bd.Escalar("SELECT cod_end_informe FROM gstpr_wm_end_informes WHERE id_end_informe=@p0", informe))
            ' Un PDF de correo que no es un informe: "no vincular" lo saca de la lista pendiente.
            Clic(Buscar(Of Button)(frm, "bt_descargar_mail"))
            Dim grid = Buscar(Of DataGridView)(frm, "dtg_ficheros")
            grid.Rows(0).Selected = True
            ' Corregir: código y fecha salen otra vez del nombre del fichero editado.
            grid.Rows(0).Cells("nombre_file").Value = "COD" & o.Asunto & "-20261130.pdf"
            Clic(Buscar(Of Button)(frm, "bt_corregir"))
            Assert.Equal("COD" & o.Asunto, CStr(grid.Rows(0).Cells("cod_end_informe").Value))
            Assert.Equal("2026-11-30", CStr(grid.Rows(0).Cells("f_informe").Value))
            ' The selected attachment leaves the pending list and gets is_gestionado set, checked
            ' after the form closes.
            Clic(Buscar(Of Button)(frm, "bt_no_vincular"))
            frm.Close()
        End Using
        ' Still one live informe: the failed creations added none and the rename changed the
        ' existing one.
        Assert.Equal(1L, Bd.Escalar("SELECT COUNT(*) FROM gstpr_wm_end_informes WHERE f_eliminar IS NULL AND id_asunto=@p0", o.Asunto))
        Assert.NotEqual("0", CStr(Bd.Escalar("SELECT is_gestionado FROM DodoM_mail_uids_email_hash_files WHERE id_hash_file=@p0", hashFile)))
    End Sub

    <Fact>
    Public Sub Homologacion_pasos_WPS_sin_combinaciones_capacidad_manual_y_combinaciones()
        Dim o As New Obra("HOM", 1)
        Dim w = WpsPreparado(o)
        Dim especUnion = Nuevo("INSERT INTO gstpr_wm_uniones_especificacion (cod_especificacion) VALUES (@p0)", "EU" & o.Nombre)
        ' The first union gets its own specification, so a combination made from that union
        ' differs from the prepared WPS's.
        Bd.Ejecutar("UPDATE gstpr_wm_datos_caracteristicas_union_generales SET cod_especificacion = @p0 WHERE id_union = @p1", especUnion, o.Uniones(0))
        Dim wpsVacio = Nuevo("INSERT INTO gstpr_calidad_wps (procedimiento) VALUES (@p0)", "VACIO" & o.Nombre)
        ' No cod_soldador here; the employee is chosen by id in the selector.
        Bd.Ejecutar("INSERT INTO empleados (cod_empleado, apellidos, nombre) VALUES (@p0, 'SOLDADOR', @p1)", o.Asunto, o.Nombre)
        ' "¿Ir a Preparar este WPS?" se contesta No; lo demás Sí.
        Using d As New Dialogos(Function(t) If(t.Contains("Ir a Preparar"), DialogResult.No, DialogResult.Yes))
            Dim frm = AbrirForm(New HomologacionSoldadoresForm(o.Asunto, Auth, "0"))
            Clic(Buscar(Of Button)(frm, "Nueva homologación"))
            Clic(Campo(Of Button)(frm, "btnGuardarHomolog"))
            ' Without a welder the save stops at step A, and without a WPS at step B.
            Assert.Contains("Seleccione un soldador en el paso A.", d.Textos.Last())
            Campo(Of SelectorLista)(frm, "selSoldadorAsist").SeleccionarPorId(o.Asunto)
            Clic(Campo(Of Button)(frm, "btnGuardarHomolog"))
            Assert.Contains("Seleccione un WPS en el paso B.", d.Textos.Last())
            ' WPS sin combinaciones: la homologación se guarda pero sin capacidades.
            Campo(Of SelectorLista)(frm, "selWpsAsist").SeleccionarPorId(wpsVacio)
            ' A WPS with no combinations saves the homologation after a warning but creates no
            ' capacity.
            Clic(Campo(Of Button)(frm, "btnGuardarHomolog"))
            Assert.Contains("Este WPS aún no tiene combinaciones", d.Textos.Last())
            Dim idHom = CInt(Bd.Escalar("SELECT id_homologacion FROM DodoM_HomologacionSoldadores WHERE f_eliminar IS NULL AND cod_empleado=@p0 AND id_wps=@p1", o.Asunto, wpsVacio))
            Assert.Equal(0L, Bd.Escalar("SELECT COUNT(*) FROM DodoM_HomologacionSoldadores_capacidad WHERE id_homologacion=@p0", idHom))
            ' Capacidad a mano (valores por defecto: primer proceso, MANUAL, sin límite) y su baja.
            Clic(Campo(Of Button)(frm, "btnCapNuevaInline"))
            Campo(Of TextBox)(frm, "txtCapComentario").Text = "manual " & o.Nombre
            Clic(Campo(Of Button)(frm, "btnCapGuardarInline"))
            ' Without choices the manual capacity gets SMAW, origin MANUAL and SIN_LIMITE; CLng
            ' fails if no such row exists.
            Dim idCap = CLng(Bd.Escalar("SELECT id_capacidad FROM DodoM_HomologacionSoldadores_capacidad WHERE f_eliminar IS NULL AND id_homologacion=@p0 AND origen='MANUAL' AND proceso='SMAW' AND tipo_limite_espesor='SIN_LIMITE'", idHom))
            Clic(Campo(Of Button)(frm, "btnCapBajaInline"))
            Assert.Contains("Dar de baja capacidad " & idCap, d.Textos.Last())
            Assert.False(IsDBNull(Bd.Escalar("SELECT f_eliminar FROM DodoM_HomologacionSoldadores_capacidad WHERE id_capacidad=@p0", idCap)))
            ' Catálogo WPS: baja de la combinación del WPS preparado.
            Campo(Of TabControl)(frm, "tabMain").SelectedIndex = 1
            Dim grid = Campo(Of DataGridView)(frm, "dgvWpsCat")
            grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id_wps").Value) = w).Cells("id_wps")
            ' The prepared WPS shows exactly one combination in dgvHashWps.
            Assert.Equal(1, Campo(Of DataGridView)(frm, "dgvHashWps").Rows.Count)
            ' The Baja button is found among the controls that share a parent with
            ' btnHashNuevaInline.
            Clic(Buscar(Of Button)(Campo(Of Button)(frm, "btnHashNuevaInline").Parent, "Baja"))
            Assert.Contains("Dar de baja esta combinacion hash?", d.Textos.Last())
            ' Combinación creada desde una unión del isométrico para el WPS sin combinaciones.
            grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id_wps").Value) = wpsVacio).Cells("id_wps")
            Campo(Of SelectorLista)(frm, "selIsoHash").SeleccionarPorId(o.Iso)
            Campo(Of SelectorLista)(frm, "selUnionHash").SeleccionarPorId(o.Uniones(0))
            ' The preview label must end with the ready text once the isometric and union are
            ' chosen.
            Assert.EndsWith("OK. Lista para crear en este WPS.", Campo(Of Label)(frm, "lblPreviewDesdeUnion").Text)
            Clic(Campo(Of Button)(frm, "btnCrearDesdeUnion"))
            frm.Close()
        End Using
        Assert.Equal(0L, Bd.Escalar("SELECT COUNT(*) FROM DodoM_combinaciones_wps_hash WHERE f_eliminar IS NULL AND id_wps=@p0", w))
        ' The combination created for the empty WPS takes specification, tipo de unión and
        ' material from the chosen union; the prepared WPS has no live one left.
        Assert.Equal(1L, Bd.Escalar("SELECT COUNT(*) FROM DodoM_combinaciones_wps_hash WHERE f_eliminar IS NULL AND id_wps=@p0 AND id_especificacion=@p1 AND id_tipo_union=@p2 AND id_materiales=@p3", wpsVacio, especUnion, o.TipoUnion, o.Material))
    End Sub

    <Fact>
    Public Sub Rechazos_sin_WDUMP_importado_avisa_y_no_exporta()
        Dim o As New Obra("RCH", 1)
        Using d As New Dialogos()
            Dim frm = AbrirForm(New RechazosSoldadoresForm(o.Asunto, Auth, 0))
            ' With no WDUMP table for a fresh Asunto, generation stops with a message, shown also
            ' in the status label, and the Excel button stays disabled.
            Clic(Campo(Of Button)(frm, "_btnGenerar"))
            Esperar(Function() d.Textos.Count > 0)
            Assert.Contains("No hay WDUMP importado para el asunto.", d.Textos.Last())
            Assert.Equal("No hay WDUMP importado para el asunto.", Campo(Of Label)(frm, "_lblEstado").Text)
            Assert.False(Campo(Of Button)(frm, "_btnExcel").Enabled)
            frm.Close()
        End Using
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Datos de obra y ayudas de interfaz
    ' ---------------------------------------------------------------------------------------

    ''' <summary>Asunto con contrato, unidad, un isométrico, un spool y N uniones de 6" en A/C, en estado de ensayo 1.</summary>
    Private NotInheritable Class Obra
        ''' <summary>
        ''' Ids of the rows built for this Obra, each a key in its own table, read by the tests.
        ''' </summary>
        Public Asunto, Contrato, ContratoUnidad, Iso, Tramo, Diametro, SectorRx, TipoUnion, Zona, Material As Integer
        Public ReadOnly Nombre As String
        Public ReadOnly Uniones As New List(Of Integer)

        Public Sub New(nombre As String, nUniones As Integer)
            ' The id is the greatest of 900000, one past the highest Asunto id and one past the
            ' highest cod_empleado, so tests can reuse it as a free cod_empleado; with top Asunto
            ' 900004 and top cod_empleado 12 it is 900005.
            Asunto = CInt(Bd.Escalar("SELECT GREATEST(900000, IFNULL(MAX(id_asunto), 0) + 1, (SELECT IFNULL(MAX(cod_empleado), 0) + 1 FROM empleados)) FROM asuntos"))
            ' The name "prefix-id" makes every code derived from it unique, as "ISO" plus name for
            ' the isometric.
            Me.Nombre = nombre & "-" & Asunto
            Bd.Ejecutar("INSERT INTO asuntos (id_asunto, asunto) VALUES (@p0, @p1)", Asunto, Me.Nombre)
            Contrato = Nuevo("INSERT INTO DodoM_contrato_cliente (id_asunto, cod_contrato, id_grupo_tu) VALUES (@p0, @p1, 1)", Asunto, Me.Nombre)
            Dim unidad = Nuevo("INSERT INTO DodoM_norravex_unidad (cod_unidad) VALUES (@p0)", "U" & Me.Nombre)
            ContratoUnidad = Nuevo("INSERT INTO DodoM_norravex_contrato_unidad (id_unidad, id_contrato_cliente) VALUES (@p0, @p1)", unidad, Contrato)
            Iso = Nuevo("INSERT INTO gstpr_wm_isometricos (id_asunto, cod_isometrico, id_contrato_unidad) VALUES (@p0, @p1, @p2)", Asunto, "ISO" & Me.Nombre, ContratoUnidad)
            Tramo = Nuevo("INSERT INTO gstpr_wm_tramos (cod_tramo, id_isometrico) VALUES (@p0, @p1)", "SP" & Me.Nombre, Iso)
            ' Diameter and Rx sector share the placas value "P" plus the Asunto id.
            Diametro = Nuevo("INSERT INTO gstpr_iso_diametros (diametro_pulgadas, cod, diametro_centesimal, placas) VALUES ('6', '6', 6, @p0)", "P" & Asunto)
            SectorRx = Nuevo("INSERT INTO gstpr_wm_sectores_rx (cod_sector_rx, placas) VALUES (@p0, @p1)", "S" & Asunto, "P" & Asunto)
            TipoUnion = Nuevo("INSERT INTO gstpr_iso_tipo_union (tipo_union) VALUES (@p0)", "BW" & Asunto)
            Zona = Nuevo("INSERT INTO gstpr_wm_ubicacion (cod_ubicacion, tipo_ubicacion) VALUES (@p0, 1)", "F" & Asunto)
            Material = Nuevo("INSERT INTO gstpr_iso_material (material, id_material_end) VALUES (@p0, 1)", "A106-" & Asunto)
            For i = 1 To nUniones
                ' cod_union is the union's position from 1, which J45 and J50 read as weld numbers
                ' "1" and "2".
                Dim u = Nuevo("INSERT INTO gstpr_wm_uniones (id_isometrico, id_tramo, cod_union) VALUES (@p0, @p1, @p2)", Iso, Tramo, i.ToString())
                Bd.Ejecutar("INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, id_isometrico, cod_union, tipo_union, diametro, material, zona_trabajo) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                            u, Iso, i.ToString(), TipoUnion, Diametro, Material, Zona)
                ' Every union starts with test, active and fabrication states at 1.
                Bd.Ejecutar("INSERT INTO gstpr_wm_datos_estados_union (id_union, id_estado_ensayo, id_estado_activo, id_estado_fabricacion) VALUES (@p0, 1, 1, 1)", u)
                Uniones.Add(u)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Appends a LAST_INSERT_ID select to the insert so the new row's id comes back; CInt fails if
    ''' the result is not numeric.
    ''' </summary>
    Private Shared Function Nuevo(sql As String, ParamArray p() As Object) As Integer
        Return CInt(Bd.Escalar(sql & "; SELECT LAST_INSERT_ID();", p))
    End Function

    ''' <summary>Abre Ensayos como lo abre el rail (asunto, auth, cliente) y lo muestra.</summary>
    Private Shared Function AbrirEnsayos(o As Obra) As Ensayos
        ' The WinForms synchronization context makes awaited code in the form resume on this
        ' thread, where Clic and Esperar pump messages.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim frm As New Ensayos(o.Asunto.ToString(), Auth, "0")
        ' Show plus DoEvents lets Load and its first layout run before the test touches controls.
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>Muestra un formulario del programa como lo muestra su llamador.</summary>
    Private Shared Function AbrirForm(Of T As Form)(frm As T) As T
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>En el primer ComboBox que lo ofrece, elige el elemento con ese texto.</summary>
    Private Shared Sub Elegir(raiz As Control, texto As String)
        For Each cb In Todos(Of ComboBox)(raiz)
            For i = 0 To cb.Items.Count - 1
                If cb.GetItemText(cb.Items(i)) = texto Then cb.SelectedIndex = i : Return
            Next
        Next
        ' Throws when no combo offers the text, so a missing choice fails at once.
        Throw New InvalidOperationException("Ningún combo ofrece " & texto)
    End Sub

    ''' <summary>El InputBox de Microsoft.VisualBasic: escribe el texto y pulsa OK.</summary>
    Private Shared Sub InputBoxResponder(f As Form, texto As String)
        ' Single fails if the input box has more than one TextBox.
        Todos(Of TextBox)(f).Single().Text = texto
        Buscar(Of Button)(f, "OK").PerformClick()
    End Sub

    ''' <summary>El diálogo Guardar como de WinForms (Mono): escribe la ruta y pulsa Save.</summary>
    Private Shared Sub GuardarComo(f As Form, ruta As String)
        ' The first combo of exactly ComboBox type that is not drop-down only is the file name
        ' box; derived combo types are skipped.
        Todos(Of ComboBox)(f).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle <> ComboBoxStyle.DropDownList).Text = ruta
        Buscar(Of Button)(f, "Save").PerformClick()
    End Sub

    ''' <summary>Texto de todas las partes XML de un .xlsx (es un zip), para buscar lo que el libro contiene.</summary>
    Private Shared Function TextoXlsx(ruta As String) As String
        ' ZipFile is loaded by assembly-qualified name and called late-bound, with zip kept as
        ' Object.
        Dim zipFile = Type.GetType("System.IO.Compression.ZipFile, System.IO.Compression.FileSystem, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", True)
        Dim zip As Object = zipFile.GetMethod("OpenRead").Invoke(Nothing, New Object() {ruta})
        Dim sb As New Text.StringBuilder()
        Try
            ' Every entry is read as text and appended, giving one string of all the book's XML
            ' parts to search in.
            For Each entrada As Object In zip.Entries
                Using lector As New IO.StreamReader(DirectCast(entrada.Open(), IO.Stream))
                    sb.Append(lector.ReadToEnd())
                End Using
            Next
        Finally
            ' Disposing in Finally closes the archive even if reading an entry fails.
            zip.Dispose()
        End Try
        Return sb.ToString()
    End Function

    ''' <summary>Caja del buscador de técnico (la que comparte panel con su lista).</summary>
    Private Shared Function TecnicoEn(raiz As Control) As TextBox
        ' The técnico box is the first TextBox whose parent also holds a ListBox.
        Return Todos(Of TextBox)(raiz).First(Function(t) t.Parent.Controls.OfType(Of ListBox)().Any())
    End Function

    ''' <summary>WPS con una combinación GTAW y su plantilla de capacidades, por los procedimientos del catálogo WPS.</summary>
    Private Shared Function WpsPreparado(o As Obra) As Integer
        Dim espec = Nuevo("INSERT INTO gstpr_wm_uniones_especificacion (cod_especificacion) VALUES (@p0)", "ESP" & o.Nombre)
        Dim wps = Nuevo("INSERT INTO gstpr_calidad_wps (procedimiento, espesor1, espesor2) VALUES (@p0, 3, 12)", "WPS" & o.Nombre)
        ' Inserts the GTAW combination for the Obra's tipo de unión and material, then builds the
        ' capacity template with REEMPLAZAR.
        Bd.Escalar("CALL sp_homolog_wps_hash_upsert(@p0, @p1, @p2, @p3, 'GTAW', NULL, @p4, 'INSERT')", wps, espec, o.TipoUnion, o.Material, Auth)
        Bd.Escalar("CALL sp_generar_wps_capacidad_plantilla(@p0, @p1, 'REEMPLAZAR')", wps, Auth)
        Return wps
    End Function

    ''' <summary>Campo privado de un formulario (los controles que el formulario construye en código).</summary>
    Private Shared Function Campo(Of T)(obj As Object, nombre As String) As T
        ' GetField looks only at the object's runtime type, so private fields of a base class are
        ' not found, and a missing name fails on GetValue; DirectCast needs the exact type.
        Return DirectCast(obj.GetType().GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(obj), T)
    End Function

    ''' <summary>Unidad → isométrico (construye spools y uniones) → marca las uniones pedidas y el END.</summary>
    Private Shared Sub SeleccionarUnionesYEnd(frm As Ensayos, o As Obra, idEnd As Integer, ParamArray indicesUnion() As Integer)
        ' Order matters: the unit lists the isometrics, the isometric builds the spool and union
        ' buttons, then unions and END are pressed.
        Clic(Buscar(Of Button)(G(frm, "gb_unidad_contrato"), "(" & o.ContratoUnidad & ")"))
        Clic(Buscar(Of Button)(G(frm, "gb_isometricos"), "(" & o.Iso & ")"))
        For Each i In indicesUnion
            Clic(Buscar(Of Button)(G(frm, "gb_uniones"), "(" & o.Uniones(i) & ")"))
        Next
        Clic(Buscar(Of Button)(G(frm, "gb_tipos_end"), "(" & idEnd & ")"))
    End Sub

    ''' <summary>Control del formulario por nombre (los del diseñador son Friend).</summary>
    Private Shared Function G(frm As Form, nombre As String) As Control
        ' Searches all descendants; First throws if no control has that name.
        Return frm.Controls.Find(nombre, True).First()
    End Function


    ''' <summary>Pulsa el control como el ratón bajo Mono: un Button recibe Click con EventArgs.Empty (ButtonBase.OnMouseUp), MouseClick con MouseEventArgs.</summary>
    Private Shared Sub Clic(c As Control)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
        For Each metodo In {"OnClick", "OnMouseClick"}
            ' OnClick gets EventArgs.Empty for a Button and the mouse args otherwise, then
            ' OnMouseClick gets the mouse args; both are found by exact parameter type.
            c.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {If(metodo = "OnClick", GetType(EventArgs), GetType(MouseEventArgs))}, Nothing).Invoke(c, New Object() {If(metodo = "OnClick" AndAlso TypeOf c Is Button, EventArgs.Empty, e)})
        Next
        ' DoEvents lets the handlers' queued work run before the caller goes on.
        Application.DoEvents()
    End Sub

    ''' <summary>Primer control del tipo cuyo Name o Text empieza por el texto dado.</summary>
    Private Shared Function Buscar(Of T As Control)(raiz As Control, texto As String) As T
        For Each c As Control In raiz.Controls
            ' Depth-first: a match is Name equal to the text or Text starting with it, and a
            ' child's subtree is searched before the next sibling.
            If TypeOf c Is T AndAlso (c.Name = texto OrElse c.Text.StartsWith(texto)) Then Return DirectCast(c, T)
            Dim h = Buscar(Of T)(c, texto)
            If h IsNot Nothing Then Return h
        Next
        ' Returns Nothing when nothing matches, so the caller fails on first use.
        Return Nothing
    End Function

    Private Shared Sub Esperar(condicion As Func(Of Boolean), Optional segundos As Integer = 30)
        ' Polls the condition every 20 ms, pumping messages, until it holds or the seconds run
        ' out; a timeout is silent.
        Dim fin = DateTime.Now.AddSeconds(segundos)
        While Not condicion() AndAlso DateTime.Now < fin
            Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>Responde los MsgBox que abre el código (Sí por defecto) y guarda su texto.</summary>
    Private NotInheritable Class Dialogos
        Implements IDisposable
        ''' <summary>
        ''' Every message box text in opening order; tests clear it to isolate a step.
        ''' </summary>
        Public ReadOnly Textos As New List(Of String)
        ''' <summary>Se llama una vez con cada diálogo modal (no MessageBox) que abre el código.</summary>
        Public AlAbrir As Action(Of Form)
        ''' <summary>
        ''' HashSet.Add returns False for a form already seen, which keeps AlAbrir to one call per
        ''' form.
        ''' </summary>
        Private ReadOnly _vistos As New HashSet(Of Form)
        Private ReadOnly _respuesta As Func(Of String, DialogResult)
        ''' <summary>
        ''' A WinForms timer ticks on the UI thread, including inside a modal box's message loop,
        ''' which lets it answer modals.
        ''' </summary>
        Private ReadOnly _timer As New System.Windows.Forms.Timer With {.Interval = 40}

        Public Sub New(Optional respuesta As Func(Of String, DialogResult) = Nothing)
            ' With no answer function every box gets Yes.
            _respuesta = If(respuesta, Function(t) DialogResult.Yes)
            AddHandler _timer.Tick, AddressOf Revisar
            _timer.Start()
        End Sub

        Private Sub Revisar(sender As Object, e As EventArgs)
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                ' A message box is spotted by its type name, only while visible and unanswered, so
                ' it is recorded once.
                If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible AndAlso f.DialogResult = DialogResult.None Then
                    ' The text is every private String field of the box joined with " | ", so
                    ' tests match pieces with Contains.
                    Dim texto = String.Join(" | ", f.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
                        Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) CStr(c.GetValue(f))))
                    Textos.Add(texto)
                    ' Setting DialogResult closes the modal box with the answer chosen for its
                    ' text.
                    f.DialogResult = _respuesta(texto)
                ElseIf f.Modal AndAlso f.Visible AndAlso AlAbrir IsNot Nothing AndAlso _vistos.Add(f) Then
                    AlAbrir(f)
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopping the timer ends all answering.
            _timer.Stop()
            _timer.Dispose()
        End Sub
    End Class
End Class
