' Turns one remesa row into a stored VT informe with its documents. It checks the row's estado,
' loads the union detail, and creates the informe. It then links the unions by moving existing
' links or by linking the required END ids, marks them accepted, fills the template into an xlsx,
' exports a PDF and uploads it. Every outcome is returned in a ResultadoRemesa rather than thrown.
' Ok turns True once the database work is done, even if file output or upload fails, and Err keeps
' only the last message assigned.
Imports System.IO

Public NotInheritable Class InformeVisualRemesaGeneracion
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Fields for steps that were never reached keep their defaults (0 or ""). IdInforme above 0
    ''' with Ok False means the informe was created but linking it failed.
    ''' </summary>
    Public NotInheritable Class ResultadoRemesa
        Public Property IdRemesa As Integer
        Public Property CodRemesa As String = ""
        Public Property CodInforme As String = ""
        Public Property IdInforme As Integer
        Public Property Vinculados As Integer
        Public Property RutaXlsx As String = ""
        Public Property RutaPdf As String = ""
        Public Property IdUpload As Integer
        Public Property Ok As Boolean
        Public Property Err As String = ""
    End Class

    ''' <summary>
    ''' Flujo completo: crea el informe VT y vincula TODAS las uniones de la remesa (mantiene la
    ''' separacion por remesa), genera Excel + PDF con la plantilla y sube el PDF.
    ''' </summary>
    Public Shared Async Function GenerarRemesaAsync(funciones As Funciones, idAsunto As Integer,
                                                    authId As String, idCliente As Integer,
                                                    fila As InformeVisualRemesaConsultas.FilaRemesaVisual,
                                                    rutaPlantilla As String, Optional abrirPdf As Boolean = False) _
        As Task(Of ResultadoRemesa)
        ' IdRemesa and CodRemesa are filled before validation, so even a rejected call reports
        ' which remesa it was, with 0 and "" when fila is Nothing.
        Dim r As New ResultadoRemesa With {.IdRemesa = If(fila Is Nothing, 0, fila.IdRemesa), .CodRemesa = If(fila Is Nothing, "", fila.CodRemesa)}

        If funciones Is Nothing OrElse idAsunto <= 0 OrElse fila Is Nothing OrElse fila.IdRemesa <= 0 Then
            r.Err = "Remesa o conexion no validas."
            Return r
        End If
        If fila.NUniones <= 0 OrElse fila.Estado = "Sin uniones" Then
            r.Err = "La remesa no tiene uniones."
            Return r
        End If
        ' Both existing-informe estados stop before anything is written, so no second informe is
        ' created for the same remesa.
        If fila.Estado = "Informe existente" Then
            r.Err = "La remesa ya tiene un informe no generico; revise antes de regenerar."
            Return r
        End If
        If fila.Estado = "Generado JalnoVio" Then
            r.Err = "Ya tiene informe VT JalnoVio (" & fila.CodInforme & "). Regenerar se implementara mas adelante."
            Return r
        End If

        '--- detalle con uniones / END (necesario para el rol del requerido y el Excel)
        Dim errDetalle As String = ""
        Dim dt As DataTable = InformeVisualRemesaConsultas.CargarDetalleUnionesRemesa(funciones, idAsunto, fila.IdRemesa, errDetalle)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            ' The fallback text is used when the detail query leaves the error empty or as Nothing.
            r.Err = If(String.IsNullOrWhiteSpace(errDetalle), "Sin uniones en la remesa.", errDetalle)
            Return r
        End If
        ' These are the distinct positive id_end_requerido values, used only by the branch that
        ' has no required role yet. For example, rows holding 5, 5, 0 and 7 give [5, 7]. A DBNull
        ' in these columns makes Convert.ToInt32 throw.
        Dim idsEndTodos As List(Of Integer) = dt.AsEnumerable().Select(Function(row) Convert.ToInt32(row("id_end_requerido"), Globalization.CultureInfo.InvariantCulture)).
            Where(Function(x) x > 0).Distinct().ToList()
        ' Value tuples compare by content, so Distinct drops repeated (id_union, id_end) pairs.
        ' Pairs with any non-positive id are removed.
        Dim items As List(Of (IdUnion As Integer, IdEnd As Integer)) =
            dt.AsEnumerable().Select(Function(row) (Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture), Convert.ToInt32(row("id_end"), Globalization.CultureInfo.InvariantCulture))).
            Where(Function(p) p.Item1 > 0 AndAlso p.Item2 > 0).Distinct().ToList()

        '--- crear informe VT
        Dim fechaInf As Date = If(fila.FechaRemesa, Date.Today)
        ' codVt serves as the informe name, the report number and the base of both file names.
        Dim codVt As String = InformeVisualRemesaConsultas.SiguienteCorrelativoNombreVt(funciones, idAsunto, fila.EsTaller, 0)
        Dim idLab As Integer = InformeVisualRemesaConsultas.IdLaboratorioRemesa(funciones, fila.IdRemesa)
        Dim creado = PorcentajeEndMarcajeAcciones.CrearInformeEnd(funciones, authId, idAsunto, codVt, idLab, fechaInf)
        ' Item1 is the new informe id and Item2 is the error text. The fallback text replaces only
        ' Nothing, not an empty string.
        If creado.Item1 <= 0 Then
            r.Err = If(creado.Item2, "No se pudo crear el informe VT.")
            Return r
        End If
        r.IdInforme = creado.Item1
        r.CodInforme = codVt

        '--- vincular uniones manteniendo la separacion por remesa
        Dim vinc As Integer = 0
        ' Rows that are already generic or already carry an informe have their existing links
        ' moved in bulk. Otherwise the required END ids are linked to the new informe.
        If fila.Estado = "Generico produccion" OrElse fila.IdInforme > 0 Then
            '--- ya arrastra rol de requerido: cambio directo de informe (bulk)
            Dim gci = Await PorcentajeEndMarcajeAcciones.CambiarInformeUnionesAsync(funciones, authId, idAsunto,
                                                                                    items, creado.Item1).ConfigureAwait(False)
            ' This counts as a failure only when error text is present and zero rows were linked.
            ' A partial count that comes with a message continues, and the message is dropped.
            If Not String.IsNullOrWhiteSpace(gci.Item3) AndAlso gci.Item1 = 0 Then
                r.Err = "Informe creado (" & codVt & ") pero no se pudo cambiar el vinculo: " & gci.Item3
                Return r
            End If
            vinc = gci.Item1
        Else
            '--- sin requerido aun: se vinculan los END requeridos al informe
            Dim bc = Await PorcentajeEndMarcajeAcciones.VincularRequeridosInformeAsync(funciones, authId, idAsunto,
                                                                                        creado.Item1, idsEndTodos).ConfigureAwait(False)
            If Not String.IsNullOrWhiteSpace(bc.Item3) AndAlso bc.Item1 = 0 Then
                r.Err = "Informe creado (" & codVt & ") pero no se pudo vincular: " & bc.Item3
                Return r
            End If
            vinc = bc.Item1
        End If
        r.Vinculados = vinc

        '--- aceptar las uniones del informe
        Dim marcaje As List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme) =
            items.Select(Function(p) New PorcentajeEndMarcajeAcciones.MarcajeItemInforme With {.IdUnion = p.IdUnion, .IdEnd = p.IdEnd}).ToList()
        ' The last argument is True only for 40 items or fewer; 41 unions pass False. A failure
        ' here only sets Err and does not stop generation, so a later message can replace it.
        Dim resAceptar = PorcentajeEndMarcajeAcciones.AplicarResultadoInformeMarcaje(funciones, authId, creado.Item1,
                                                                                     marcaje, 1, -1, True, Nothing, marcaje.Count <= 40)
        If Not String.IsNullOrWhiteSpace(resAceptar.Item2) AndAlso resAceptar.Item1 = 0 Then
            r.Err = "Informe vinculado pero no se aplico aceptado: " & resAceptar.Item2
        End If

        '--- Excel + PDF
        Dim cab As InformeVisualRemesaExcel.DatosCabecera = ConstruirCabecera(funciones, idAsunto, idCliente, fila, codVt, fechaInf, dt)
        Dim filas As List(Of InformeVisualRemesaExcel.FilaUnion) = ConstruirFilas(dt)

        ' The seconds-resolution timestamp keeps reruns from overwriting earlier files. For
        ' example, codVt "A/1" gives names starting "A_1_" followed by yyyyMMdd_HHmmss.
        Dim carpeta As String = CarpetaSalidaAsunto(idAsunto)
        Dim marca As String = DateTime.Now.ToString("yyyyMMdd_HHmmss", Globalization.CultureInfo.InvariantCulture)
        Dim baseNom As String = SanitizarNombreFichero(codVt) & "_" & marca
        Dim rutaXlsx As String = Path.Combine(carpeta, baseNom & ".xlsx")
        Dim rutaPdf As String = Path.Combine(carpeta, baseNom & ".pdf")

        Dim hojaInf As String = ""
        Dim errExcel As String = ""
        ' hojaInf comes back as the sheet to export. A spreadsheet failure still sets Ok True
        ' because the database steps are complete, and no PDF is attempted.
        If Not InformeVisualRemesaExcel.GenerarXlsx(rutaPlantilla, rutaXlsx, cab, filas, hojaInf, errExcel) Then
            r.Err = "Informe BD OK (" & codVt & "); Excel: " & errExcel
            r.Ok = True
            Return r
        End If
        r.RutaXlsx = rutaXlsx

        Dim okPdf As Boolean
        ' An empty sheet name exports the whole workbook; otherwise only that sheet is exported.
        If String.IsNullOrWhiteSpace(hojaInf) Then
            okPdf = DocumentoPdf.Exportar(rutaXlsx, rutaPdf)
        Else
            okPdf = DocumentoPdf.ExportarHoja(rutaXlsx, hojaInf, rutaPdf)
        End If
        ' The export result is not trusted alone; the PDF file must also exist on disk.
        If Not okPdf OrElse Not File.Exists(rutaPdf) Then
            r.Err = "Informe BD + Excel OK; fallo al exportar PDF (¿Excel instalado?)."
            r.Ok = True
            Return r
        End If
        r.RutaPdf = rutaPdf

        '--- subir el PDF al gestor de documentos de la remesa
        Dim upl = PorcentajeEndMarcajeAcciones.SubirPdfInformeEndDesdeRuta(idAsunto, authId, idCliente, creado.Item1, rutaPdf)
        ' An upload id above 0 is recorded. A zero id with no message leaves Err untouched.
        If upl.Item1 > 0 Then
            r.IdUpload = upl.Item1
        ElseIf Not String.IsNullOrWhiteSpace(upl.Item2) Then
            r.Err = "PDF generado; no se pudo subir al gestor: " & upl.Item2
        End If

        r.Ok = True
        ' Opening the PDF is best-effort; any exception from the shell start is swallowed and does
        ' not change the result.
        If abrirPdf AndAlso File.Exists(rutaPdf) Then
            Try
                Process.Start(New ProcessStartInfo(rutaPdf) With {.UseShellExecute = True})
            Catch
            End Try
        End If
        Return r
    End Function

    Private Shared Function ConstruirCabecera(funciones As Funciones, idAsunto As Integer, idCliente As Integer,
                                              fila As InformeVisualRemesaConsultas.FilaRemesaVisual,
                                              codVt As String, fechaInf As Date, dt As DataTable) _
        As InformeVisualRemesaExcel.DatosCabecera
        Dim jobNr As String = PorcentajeEndAsuntoConsultas.NombreAsunto(idAsunto)
        Dim cliente As String = ""
        If idCliente > 0 AndAlso funciones IsNot Nothing Then
            ' The id is a positive integer formatted with the invariant culture, so only digits
            ' are concatenated into the SQL. A Nothing result becomes "".
            cliente = funciones.Consulta_string("SELECT cliente FROM clientes WHERE id_cliente = " &
                                                idCliente.ToString(Globalization.CultureInfo.InvariantCulture),
                                                "cliente")
            If cliente Is Nothing Then cliente = ""
            cliente = cliente.Trim()
        End If

        ' "CS" is the header material when no row has a non-empty material; wps falls back to "".
        Dim material As String = ModoTexto(dt, "material", "CS")
        Dim wps As String = ModoTexto(dt, "wps", "")
        Dim place As String = If(fila.EsTaller, "WELD SHOP", "FIELD")

        Return New InformeVisualRemesaExcel.DatosCabecera With {
            .ReportNr = codVt,
            .JobNr = jobNr,
            .Cliente = cliente,
            .Place = place,
            .Material = material,
            .Wps = wps,
            .Inspector = If(fila.NombreInspector, "").Trim(),
            .FechaInforme = fechaInf,
            .PlaceAndDate = place & ", " & fechaInf.ToString("dd/MM/yyyy", Globalization.CultureInfo.CurrentCulture)
        }
    End Function

    ''' <summary>
    ''' Builds one FilaUnion per DataTable row in table order. Unlike items, nothing is
    ''' deduplicated, and missing or null columns become "".
    ''' </summary>
    Private Shared Function ConstruirFilas(dt As DataTable) As List(Of InformeVisualRemesaExcel.FilaUnion)
        Dim filas As New List(Of InformeVisualRemesaExcel.FilaUnion)
        For Each row As DataRow In dt.Rows
            filas.Add(New InformeVisualRemesaExcel.FilaUnion With {
                .Dwg = Txt(row, "dwg"),
                .Spec = Txt(row, "spec"),
                .Material = Txt(row, "material"),
                .Weld = Txt(row, "weld"),
                .Tipo = Txt(row, "tipo"),
                .Diametro = Txt(row, "diametro"),
                .Thickness = Txt(row, "thickness"),
                .Welder = Txt(row, "welder")
            })
        Next
        Return filas
    End Function

    ''' <summary>Valor mas frecuente no vacio de una columna (para cabeceras homogeneas), o fallback.</summary>
    Private Shared Function ModoTexto(dt As DataTable, col As String, fallback As String) As String
        ' Convert.ToString turns DBNull into "", so nulls are skipped as empty. Grouping ignores
        ' case, and the key is the first spelling seen. For example, "SS", "cs", "CS" gives the
        ' group "cs" with count 2. On ties, the stable sort keeps the group that appeared first.
        If dt Is Nothing OrElse Not dt.Columns.Contains(col) OrElse dt.Rows.Count = 0 Then Return fallback
        Dim top = dt.AsEnumerable().Select(Function(row) Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture).Trim()).
            Where(Function(s) s.Length > 0).
            GroupBy(Function(s) s, StringComparer.OrdinalIgnoreCase).
            OrderByDescending(Function(g) g.Count()).
            FirstOrDefault()
        Return If(top Is Nothing, fallback, top.Key)
    End Function

    Private Shared Function Txt(row As DataRow, col As String) As String
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return ""
        Return Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' The asunto name is used, or the id when the name is blank. "/" is replaced before the other
    ''' invalid characters.
    ''' </summary>
    Private Shared Function CarpetaSalidaAsunto(idAsunto As Integer) As String
        Dim jobNr As String = PorcentajeEndAsuntoConsultas.NombreAsunto(idAsunto)
        If String.IsNullOrWhiteSpace(jobNr) Then jobNr = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim sub1 As String = SanitizarNombreFichero(jobNr.Replace("/"c, "_"c))
        Dim carpeta As String = Path.Combine("C:\Solvirel_dodom\Control_Calidad\Inspeccion_Visual", sub1)
        ' If the fixed base folder cannot be created, a temp subfolder is used instead. Creating
        ' that fallback folder is not guarded, so its exception propagates to the caller.
        Try
            If Not Directory.Exists(carpeta) Then Directory.CreateDirectory(carpeta)
        Catch
            carpeta = Path.Combine(Path.GetTempPath(), "JalnoVio_VT", sub1)
            Directory.CreateDirectory(carpeta)
        End Try
        Return carpeta
    End Function

    ''' <summary>
    ''' Each invalid file-name character becomes "_", so "A:B" gives "A_B". Nothing or blank input
    ''' yields "VT".
    ''' </summary>
    Private Shared Function SanitizarNombreFichero(s As String) As String
        Dim resultado As String = If(s, "").Trim()
        For Each c As Char In Path.GetInvalidFileNameChars()
            resultado = resultado.Replace(c, "_"c)
        Next
        Return If(resultado.Length = 0, "VT", resultado)
    End Function

End Class
