Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Subida masiva de PDFs de informe desde una carpeta. El fichero se asocia a un
''' informe por su código: el nombre del PDF (sin extensión) debe coincidir con
''' <c>informes.cod</c>.
'''
''' Coincidencia de código de informe:
'''  1. exacta, sin distinguir mayúsculas ni espacios sobrantes (primer criterio);
'''  2. normalizada (solo letras y dígitos, sin distinguir mayúsculas) como margen.
''' Sin coincidencia o con ambigüedad no se adivina: se indica en el resumen para
''' subirlo a mano. Un nombre con «'» se rechaza (no admitido por el gestor documental).
''' </summary>
Public Module PorcentajeEndInformePdfMasivo

    ' Estados del resultado por fichero (se usan tal cual en el resumen del usuario).
    Public Const EstadoSubido As String = "Subido"                 ' PDF nuevo vinculado
    Public Const EstadoNuevaRevision As String = "Nueva revisión"  ' mismo nombre, hash distinto
    Public Const EstadoYaSubido As String = "Ya subido"            ' salta: el informe ya tiene ese mismo PDF
    Public Const EstadoSinCoincidencia As String = "Sin coincidencia"
    Public Const EstadoAmbiguo As String = "Ambiguo"               ' más de un informe con ese código
    Public Const EstadoErrorSubida As String = "Error"            ' fallo de la subida

    ' Informe del asunto tal como lo devuelve el catálogo.
    Private Structure InformeCandidato
        Public Id As Integer
        Public Cod As String
    End Structure

    ''' <summary>Resultado de un PDF del lote, para el resumen final.</summary>
    Public NotInheritable Class ResultadoFicheroPdf
        Public Property Fichero As String = ""
        Public Property CodInforme As String = ""
        Public Property Estado As String = ""
        Public Property Detalle As String = ""
    End Class

    ' Clave de coincidencia exacta (sin distinguir mayúsculas), sin espacios sobrantes.
    Private Function ClaveExacta(ByVal nombre As String) As String
        Return If(nombre, "").Trim().ToUpperInvariant()
    End Function

    ' Clave normalizada: solo letras y dígitos, mayúsculas. Así «SVA/IV111» y «SVA / IV111»
    ' coinciden como iguales, y solo se usa como margen no primario.
    Private Function ClaveNormalizada(ByVal nombre As String) As String
        Dim t As String = ClaveExacta(nombre)
        If t = "" Then Return ""
        Dim sb As New StringBuilder(t.Length)
        For Each c As Char In t
            If Char.IsLetterOrDigit(c) Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    Private Sub AgregarClave(ByVal mapa As Dictionary(Of String, List(Of InformeCandidato)), ByVal clave As String, ByVal cand As InformeCandidato)
        ' A code with no letters or digits has no normalized key and can only match exactly.
        If clave = "" Then Return
        Dim lista As List(Of InformeCandidato) = Nothing
        If Not mapa.TryGetValue(clave, lista) Then
            lista = New List(Of InformeCandidato)()
            mapa(clave) = lista
        End If
        ' Candidates are deduplicated by Id, so a report repeated in the catalogue does not count
        ' as ambiguous.
        If Not lista.Any(Function(c) c.Id = cand.Id) Then lista.Add(cand)
    End Sub

    Private Function Md5Fichero(ByVal ruta As String) As String
        Try
            Using hasher As MD5 = MD5.Create()
                Using s As FileStream = File.OpenRead(ruta)
                    ' The result is 32 upper-case hex characters with no dashes.
                    Return BitConverter.ToString(hasher.ComputeHash(s)).Replace("-", "")
                End Using
            End Using
        Catch
            ' Any read failure is turned into "no hash" instead of stopping the batch.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Recorre los PDFs de una carpeta y los sube al asunto, vinculando cada uno en el
    ''' informe cuyo código coincide con el nombre del fichero (sin la extensión). Un
    ''' fichero por petición y orden alfabético por nombre para que el avance y el
    ''' resumen sean predecibles. Solo se contemplan *.pdf.
    ''' </summary>
    Public Function SubirCarpeta(ByVal idAsunto As Integer, ByVal authId As String, ByVal idCliente As Integer, ByVal carpeta As String, ByVal progreso As Action(Of Integer, Integer, String)) As List(Of ResultadoFicheroPdf)
        Dim resultados As New List(Of ResultadoFicheroPdf)()

        Dim ficheros As List(Of String) = IO.Directory.GetFiles(carpeta, "*.pdf", IO.SearchOption.TopDirectoryOnly).OrderBy(Function(r) Path.GetFileName(r), StringComparer.OrdinalIgnoreCase).ToList()
        ' An empty folder returns an empty list without loading the catalogue.
        If ficheros.Count = 0 Then Return resultados

        ' Catálogo de informes del asunto: id y código de cada informe, en dos mapas
        ' (clave exacta y clave normalizada).
        Dim porCod As New Dictionary(Of String, List(Of InformeCandidato))(StringComparer.Ordinal)
        Dim porCodNorm As New Dictionary(Of String, List(Of InformeCandidato))(StringComparer.Ordinal)
        Dim catalogo As DataTable = PorcentajeEndMarcajeAcciones.CargarInformesAsunto(idAsunto)
        For Each row As DataRow In catalogo.Rows
            ' A null id is skipped before Convert.ToInt32, which would otherwise throw.
            If row.IsNull("id") Then Continue For
            Dim cand As New InformeCandidato()
            cand.Id = Convert.ToInt32(row("id"), CultureInfo.InvariantCulture)
            cand.Cod = Convert.ToString(row("cod"), CultureInfo.InvariantCulture).Trim()
            ' Rows with a non-positive id or a blank code cannot be matched and are left out of
            ' both maps.
            If cand.Id <= 0 OrElse cand.Cod = "" Then Continue For
            AgregarClave(porCod, ClaveExacta(cand.Cod), cand)
            AgregarClave(porCodNorm, ClaveNormalizada(cand.Cod), cand)
        Next

        Dim fn As New Funciones(CStr(idAsunto), "", CStr(0))

        Dim i As Integer = 0
        For Each fichero As String In ficheros
            i += 1
            Dim nombre As String = Path.GetFileName(fichero)
            ' The callback receives a 1-based position before the file is processed, so the last
            ' call is (total, total).
            If progreso IsNot Nothing Then progreso(i, ficheros.Count, nombre)
            Dim res As New ResultadoFicheroPdf() With {.Fichero = nombre}
            ' The result is added before any check, so every file gets a row even when a Continue
            ' For skips it.
            resultados.Add(res)

            ' Código del informe = el nombre del PDF sin la extensión.
            Dim codFichero As String = IO.Path.GetFileNameWithoutExtension(fichero)

            ' Un apóstrofo en el nombre no lo admite el gestor documental.
            If codFichero.IndexOf("'"c) >= 0 Then
                res.Estado = EstadoErrorSubida
                res.Detalle = "El nombre contiene un apóstrofo ('), no admitido por el gestor documental."
                Continue For
            End If

            ' Coincidencia de código: exacta primero; si no la hay, normalizada como margen.
            Dim candidatos As List(Of InformeCandidato) = Nothing
            ' The normalized key is tried only when the exact key is missing. An exact key that
            ' exists always has at least one candidate, because AgregarClave never leaves an empty
            ' list.
            If Not porCod.TryGetValue(ClaveExacta(codFichero), candidatos) Then
                porCodNorm.TryGetValue(ClaveNormalizada(codFichero), candidatos)
            End If
            If candidatos Is Nothing OrElse candidatos.Count = 0 Then
                res.Estado = EstadoSinCoincidencia
                res.Detalle = "Ningún informe del asunto se llama así."
                Continue For
            End If
            ' Different codes can share a normalized key, for example "SVA/IV111" and "SVAIV111",
            ' and then the file is reported as ambiguous instead of guessed.
            If candidatos.Count > 1 Then
                res.Estado = EstadoAmbiguo
                res.Detalle = "Coincide con varios informes: " & String.Join(", ", candidatos.Select(Function(c) c.Cod)) & ". Subirlo manualmente."
                Continue For
            End If
            Dim cand As InformeCandidato = candidatos(0)
            res.CodInforme = cand.Cod

            Try
                ' Ya subido: el informe ya tiene este mismo contenido, por hash idéntico
                ' o, si no hay hash para comparar, por mismo nombre de fichero.
                Dim nombreFich As String = codFichero.Split("."c)(0)
                Dim existentes As List(Of DataRow) = PorcentajeEndMarcajeAcciones.CargarUploadsPdfInformeEnd(fn, cand.Id).Rows.Cast(Of DataRow)().ToList()
                ' The file is hashed only when the report already has uploads, so a report with
                ' none never reads the file. An empty hash means there was nothing to compare or
                ' the file could not be read.
                Dim hashFichero As String = If(existentes.Count > 0, Md5Fichero(fichero), "")
                ' The comparison ignores case because Md5Fichero produces upper-case hex, while
                ' stored hashes may be in either case.
                If hashFichero <> "" AndAlso existentes.Any(Function(r) String.Equals(Convert.ToString(r("hash"), CultureInfo.InvariantCulture).Trim(), hashFichero, StringComparison.OrdinalIgnoreCase)) Then
                    res.Estado = EstadoYaSubido
                    res.Detalle = "El informe ya tiene este mismo PDF (hash idéntico); no se re-sube."
                    Continue For
                End If
                Dim mismoNombre As List(Of DataRow) = existentes.Where(Function(r) String.Equals(Convert.ToString(r("nombre_fichero"), CultureInfo.InvariantCulture).Trim(), nombreFich, StringComparison.OrdinalIgnoreCase)).ToList()
                If mismoNombre.Count > 0 Then
                    ' Sin hash propio o sin hash en las filas existentes no se puede comparar.
                    If hashFichero = "" OrElse mismoNombre.All(Function(r) Convert.ToString(r("hash"), CultureInfo.InvariantCulture).Trim() = "") Then
                        res.Estado = EstadoYaSubido
                        res.Detalle = "Ya existe un PDF con este nombre y no hay hash para comparar; no se re-sube."
                        Continue For
                    End If
                End If

                ' This is decided before the upload so the result can say whether it is a new
                ' revision or a first link.
                Dim mismoNombreHay As Boolean = mismoNombre.Count > 0
                Dim subida As (IdUpload As Integer, ErrorHttp As String) =
                    PorcentajeEndMarcajeAcciones.SubirPdfInformeEndDesdeRuta(idAsunto, authId, idCliente, cand.Id, fichero)
                ' A reported error takes precedence over any id. A blank error with an id of zero
                ' or less is also treated as a failure.
                If Not String.IsNullOrWhiteSpace(subida.ErrorHttp) Then
                    res.Estado = EstadoErrorSubida
                    res.Detalle = subida.ErrorHttp
                ElseIf subida.IdUpload > 0 Then
                    If mismoNombreHay Then
                        ' El informe ya tenía un PDF con este nombre y contenido distinto:
                        ' se sube como nueva revisión.
                        res.Estado = EstadoNuevaRevision
                        res.Detalle = "El PDF existente con este nombre difiere (hash); subido como nueva revisión (id_upload " & subida.IdUpload.ToString(CultureInfo.InvariantCulture) & ")."
                    Else
                        res.Estado = EstadoSubido
                        res.Detalle = "Vinculado al informe (id_upload " & subida.IdUpload.ToString(CultureInfo.InvariantCulture) & ")."
                    End If
                Else
                    res.Estado = EstadoErrorSubida
                    res.Detalle = "El gestor documental no devolvió id_upload."
                End If
            Catch ex As Exception
                res.Estado = EstadoErrorSubida
                res.Detalle = ex.Message
            End Try
        Next

        Return resultados
    End Function

    ''' <summary>Diálogo sencillo de avance durante la subida de la carpeta.</summary>
    Public Function CrearDialogoProgreso(ByVal total As Integer) As Form
        Dim frm As New Form() With {
            .Text = "Subida masiva de PDFs",
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .StartPosition = FormStartPosition.CenterParent,
            .MinimizeBox = False,
            .MaximizeBox = False,
            .ControlBox = False,
            .ClientSize = New Size(420, 86)
        }
        Dim lblProgreso As New Label() With {.Name = "lblProgreso", .Text = "Preparando…", .AutoEllipsis = True}
        lblProgreso.SetBounds(12, 12, 396, 18)
        ' The maximum is kept at 1 or more, so a total of 0 still gives a valid range.
        Dim pb As New ProgressBar() With {.Name = "pbProgreso", .Minimum = 0, .Maximum = Math.Max(total, 1), .Value = 0}
        pb.SetBounds(12, 40, 396, 22)
        frm.Controls.Add(lblProgreso)
        frm.Controls.Add(pb)
        Return frm
    End Function

    Public Sub ActualizarProgreso(ByVal frm As Form, ByVal i As Integer, ByVal total As Integer, ByVal fichero As String)
        If frm Is Nothing OrElse frm.IsDisposed Then Return
        ' The controls are looked up by the names set in CrearDialogoProgreso. Renaming one makes
        ' this silently stop updating.
        Dim lblProgreso = TryCast(frm.Controls("lblProgreso"), Label)
        Dim pb = TryCast(frm.Controls("pbProgreso"), ProgressBar)
        If lblProgreso IsNot Nothing Then lblProgreso.Text = "Subiendo " & i.ToString(CultureInfo.InvariantCulture) & "/" & total.ToString(CultureInfo.InvariantCulture) & ": " & fichero
        If pb IsNot Nothing Then
            pb.Maximum = Math.Max(total, 1)
            ' The value is clamped because ProgressBar.Value throws when it falls outside
            ' Minimum..Maximum.
            pb.Value = Math.Min(Math.Max(i, pb.Minimum), pb.Maximum)
        End If
    End Sub

    ''' <summary>
    ''' Muestra el resumen de la subida masiva: un resumen de totales y el resultado por
    ''' fichero (informe vinculado o motivo del descarte) en una tabla de solo lectura
    ''' con color por estado y columnas ordenables.
    ''' </summary>
    Public Sub MostrarResultados(ByVal owner As IWin32Window, ByVal carpeta As String, ByVal resultados As List(Of ResultadoFicheroPdf))
        resultados = If(resultados, New List(Of ResultadoFicheroPdf)())
        Dim nSubidos As Integer = resultados.Where(Function(r) r.Estado = EstadoSubido).Count()
        Dim nNuevaRev As Integer = resultados.Where(Function(r) r.Estado = EstadoNuevaRevision).Count()
        Dim nYaSubidos As Integer = resultados.Where(Function(r) r.Estado = EstadoYaSubido).Count()
        ' Ambiguous files are counted together with unmatched files under "sin coincidencia".
        Dim nSinCoinc As Integer = resultados.Where(Function(r) r.Estado = EstadoSinCoincidencia OrElse r.Estado = EstadoAmbiguo).Count()
        Dim nErrores As Integer = resultados.Where(Function(r) r.Estado = EstadoErrorSubida).Count()

        Dim frm As New Form() With {
            .Text = "Subida masiva de PDFs · resultado",
            .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(860, 520),
            .MinimizeBox = False,
            .ShowIcon = False
        }

        Dim lblResumen As New Label() With {
            .Dock = DockStyle.Top,
            .Height = 34,
            .Padding = New Padding(8, 8, 8, 0),
            .AutoEllipsis = True,
            .Text = carpeta & "  ·  " & resultados.Count.ToString(CultureInfo.InvariantCulture) & " PDF: " & nSubidos.ToString(CultureInfo.InvariantCulture) & " subidos, " & nNuevaRev.ToString(CultureInfo.InvariantCulture) & " nuevas revisiones, " & nYaSubidos.ToString(CultureInfo.InvariantCulture) & " ya subidos, " & nSinCoinc.ToString(CultureInfo.InvariantCulture) & " sin coincidencia, " & nErrores.ToString(CultureInfo.InvariantCulture) & " con error."
        }

        Dim gridResultado As New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .BackgroundColor = Color.White,
            .ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText
        }
        gridResultado.Columns.Add(NuevaColumnaResultado("fichero", "Fichero", 32))
        gridResultado.Columns.Add(NuevaColumnaResultado("informe", "Informe", 20))
        gridResultado.Columns.Add(NuevaColumnaResultado("estado", "Estado", 13))
        gridResultado.Columns.Add(NuevaColumnaResultado("detalle", "Detalle", 35))
        For Each r In resultados
            Dim idx As Integer = gridResultado.Rows.Add(r.Fichero, r.CodInforme, r.Estado, r.Detalle)
            Dim colorFila As Color
            Select Case r.Estado
                Case EstadoSubido : colorFila = Color.FromArgb(225, 245, 225)
                Case EstadoNuevaRevision : colorFila = Color.FromArgb(219, 234, 247)
                Case EstadoYaSubido : colorFila = Color.FromArgb(238, 238, 238)
                Case EstadoErrorSubida : colorFila = Color.FromArgb(250, 220, 220)
                ' This branch covers both Sin coincidencia and Ambiguo.
                Case Else : colorFila = Color.FromArgb(255, 243, 214)
            End Select
            gridResultado.Rows(idx).DefaultCellStyle.BackColor = colorFila
        Next

        Dim botones As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .Height = 40,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(6)
        }
        Dim btn As New Button() With {.Text = "Cerrar", .Width = 84, .Height = 26}
        AddHandler btn.Click, Sub() frm.Close()

        ' Copia toda la tabla al portapapeles, separada por tabuladores.
        Dim btnCopiarTodo As New Button() With {.Text = "Copiar todo", .Width = 92, .Height = 26}
        AddHandler btnCopiarTodo.Click, Sub()
                                             Dim txt As New System.Text.StringBuilder()
                                             ' The text follows the processing order, not the
                                             ' current sort of the grid. The header line also
                                             ' keeps the text non-empty for Clipboard.SetText.
                                             txt.AppendLine("Fichero" & vbTab & "Informe" & vbTab & "Estado" & vbTab & "Detalle")
                                             For Each r In resultados
                                                 txt.AppendLine(r.Fichero & vbTab & r.CodInforme & vbTab & r.Estado & vbTab & r.Detalle)
                                             Next
                                             ' The clipboard can be held by another process. A
                                             ' failed copy is ignored, and the dialog stays open.
                                             Try
                                                 Clipboard.SetText(txt.ToString())
                                             Catch
                                             End Try
                                         End Sub

        ' With right-to-left flow the first button added sits rightmost, so Cerrar ends up at the
        ' right edge.
        botones.Controls.Add(btn)
        botones.Controls.Add(btnCopiarTodo)
        ' The Fill grid is added before the Top and Bottom controls, so docking gives it only the
        ' space they leave.
        frm.Controls.Add(gridResultado)
        frm.Controls.Add(lblResumen)
        frm.Controls.Add(botones)
        ' Enter closes the dialog.
        frm.AcceptButton = btn

        frm.ShowDialog(owner)
        ' ShowDialog does not dispose the form when it closes, so it is disposed here.
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' Columna de texto plano de la tabla de resultados, ordenable.
    ''' </summary>
    Private Function NuevaColumnaResultado(ByVal nombre As String, ByVal cabecera As String, ByVal pesoFill As Integer) As DataGridViewTextBoxColumn
        Return New DataGridViewTextBoxColumn() With {
            .Name = nombre,
            .HeaderText = cabecera,
            .FillWeight = pesoFill,
            .SortMode = DataGridViewColumnSortMode.Automatic
        }
    End Function

End Module
