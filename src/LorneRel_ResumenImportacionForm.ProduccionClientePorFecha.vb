' Produces the client weld-progress dataset, either for a production date or for a resend of
' homologated welds, by calling a MySQL stored procedure and copying every returned result set
' into a ProduccionClientePorFechaResult. The summary table is found among those tables by its
' column names, and its first row supplies the DWIR prefix, proposed DWIR, last DWIR used, batch
' id and trace counts. The detail table is shown in a read-only preview. Before saving, the rows
' are filtered on the messages in their Error column, "NA" dates are cleared, and the file name is
' rebuilt with the same date rules used for the procedure call.
Option Explicit On

Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports MySqlConnector

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits Form

    ''' <summary>
    ''' Runs the resend procedure and returns its tables plus the summary values. If the call fails,
    ''' the Finally block still closes the connection and the exception propagates, so no partial
    ''' result is returned.
    ''' </summary>
    Private Function EjecutarDatasetReenvioHomologadasCliente(confirmarDwir As Boolean, reutilizarDwirDia As Boolean) As ProduccionClientePorFechaResult
        ' DwirPropuesto and DwirUltimoUsado get no starting value here, unlike in the by-date
        ' method; they are set only when the summary table has those columns.
        Dim resultado As New ProduccionClientePorFechaResult() With {
            .Tablas = New List(Of DataTable)(),
            .DwirPrefijo = "VT-SELRIRA",
            .IdEnvioLote = 0
        }
        ' The name is based on today's date, not on a production date: eight digits (day, month,
        ' year) followed by "-reenvio homologadas_Import_Weld Progress.xls". InvariantCulture
        ' keeps the digits the same under any regional setting.
        Dim nombreFichero = String.Concat(DateTime.Today.ToString("ddMMyyyy", CultureInfo.InvariantCulture), "-reenvio homologadas_Import_Weld Progress.xls")
        ' The connection is opened and closed through AbrirConexionConsultaLarga and
        ' CerrarConexionConsultaLarga, and the close sits in Finally so it runs even when the
        ' procedure call throws.
        Dim conEx As New Conexion(Nothing)
        Try
            AbrirConexionConsultaLarga(conEx)
            ' The full path is only passed to the procedure as a parameter; this method does not
            ' create or write the file itself.
            Dim rutaFichero As String = Path.Combine("C:\Solvirel_dodom\importacion_cliente\Import_Weld Progress", nombreFichero)

            ' The stored procedure is invoked with a CALL statement, so the command type is Text;
            ' the 240-second timeout allows for long dataset generation.
            Using cmd As New MySqlCommand("CALL sp_cliente_uniones_generar_dataset_reenvio_resueltas(@p_id_asunto, @p_nombre_fichero, @p_ruta_fichero, @p_e_crear, @p_confirmar_dwir, @p_reutilizar_dwir_dia)", conEx.conexion)
                cmd.CommandType = CommandType.Text
                cmd.CommandTimeout = 240
                cmd.Parameters.AddWithValue("@p_id_asunto", _imp._asunto)
                cmd.Parameters.AddWithValue("@p_nombre_fichero", nombreFichero)
                cmd.Parameters.AddWithValue("@p_ruta_fichero", rutaFichero)
                ' When no authenticated id is available, the creator recorded by the procedure
                ' falls back to "sistema".
                cmd.Parameters.AddWithValue("@p_e_crear", If(_imp._auth_id, "sistema"))
                ' Boolean flags are sent as 1 or 0 integers rather than as Boolean values.
                cmd.Parameters.AddWithValue("@p_confirmar_dwir", If(confirmarDwir, 1, 0))
                cmd.Parameters.AddWithValue("@p_reutilizar_dwir_dia", If(reutilizarDwirDia, 1, 0))

                Dim dsProduccion As New DataSet()
                Using da As New MySqlDataAdapter(cmd)
                    ' Fill adds one DataTable to the DataSet for each result set the procedure
                    ' returns, in the order they are returned.
                    da.Fill(dsProduccion)
                End Using

                For Each tablaOrigen As DataTable In dsProduccion.Tables
                    ' Copy gives each table its own rows and schema, independent of dsProduccion,
                    ' which goes out of scope here.
                    resultado.Tablas.Add(tablaOrigen.Copy())
                Next
            End Using

            ' The summary is identified by its columns rather than by its position, and only its
            ' first row is read.
            Dim tablaResumen As DataTable = ObtenerTablaResumenProduccionCliente(resultado.Tablas)
            If tablaResumen IsNot Nothing AndAlso tablaResumen.Rows.Count > 0 Then
                Dim filaResumen As DataRow = tablaResumen.Rows(0)
                If tablaResumen.Columns.Contains("dwir_prefijo") Then
                    ' If the column exists but holds DBNull, this overwrites the "VT-SELRIRA" default
                    ' with an empty string. The preview shows "VT-SELRIRA" again for a blank prefix.
                    resultado.DwirPrefijo = Convert.ToString(filaResumen("dwir_prefijo"), CultureInfo.InvariantCulture)
                End If
                If tablaResumen.Columns.Contains("dwir_propuesto") Then
                    ' A DBNull value converts to an empty string, which replaces the previous
                    ' value.
                    resultado.DwirPropuesto = Convert.ToString(filaResumen("dwir_propuesto"), CultureInfo.InvariantCulture)
                End If
                If tablaResumen.Columns.Contains("dwir_ultimo_usado") Then
                    resultado.DwirUltimoUsado = Convert.ToString(filaResumen("dwir_ultimo_usado"), CultureInfo.InvariantCulture)
                End If
                If tablaResumen.Columns.Contains("id_envio_lote") Then
                    ' TryParse writes 0 when parsing fails. For example, a DBNull id becomes ""
                    ' and leaves IdEnvioLote at 0.
                    Long.TryParse(Convert.ToString(filaResumen("id_envio_lote"), CultureInfo.InvariantCulture), resultado.IdEnvioLote)
                End If
                If tablaResumen.Columns.Contains("total_sin_colada_trace1") Then
                    ' A count that is missing or not numeric ends up as 0, so the preview shows no
                    ' trace warning for it.
                    Integer.TryParse(Convert.ToString(filaResumen("total_sin_colada_trace1"), CultureInfo.InvariantCulture), resultado.TotalSinColadaTrace1)
                End If
                If tablaResumen.Columns.Contains("total_sin_colada_trace2") Then
                    Integer.TryParse(Convert.ToString(filaResumen("total_sin_colada_trace2"), CultureInfo.InvariantCulture), resultado.TotalSinColadaTrace2)
                End If
            End If
        Finally
            CerrarConexionConsultaLarga(conEx)
        End Try
        ' Set only after a successful call; the by-date method does not fill this field.
        resultado.NombreFichero = nombreFichero
        Return resultado
    End Function

    ''' <summary>
    ''' Runs the by-date procedure. In late mode (modoAtrasada), the procedure gets both the
    ''' excluded production date and a capture date.
    ''' </summary>
    Private Function EjecutarDatasetProduccionClientePorFecha(fechaProduccion As Date, confirmarDwir As Boolean, reutilizarDwirDia As Boolean, Optional modoAtrasada As Boolean = False, Optional fechaCaptura As Date? = Nothing) As ProduccionClientePorFechaResult
        Dim resultado As New ProduccionClientePorFechaResult() With {
            .Tablas = New List(Of DataTable)(),
            .DwirPrefijo = "VT-SELRIRA",
            .DwirPropuesto = "",
            .DwirUltimoUsado = "",
            .IdEnvioLote = 0
        }
        Dim conEx As New Conexion(Nothing)
        Try
            AbrirConexionConsultaLarga(conEx)

            Dim sufijoFecha As String = fechaProduccion.ToString("ddMMyyyy", CultureInfo.InvariantCulture)
            ' When no capture date is given, the production date is used. Only the date part is
            ' kept, so a time of day never reaches the procedure.
            Dim fechaCapturaFecha As Date = If(fechaCaptura.HasValue, fechaCaptura.Value.Date, fechaProduccion.Date)
            Dim nombreFichero As String
            ' Normal mode yields "<prod>-Import_Weld Progress.xls". Late mode yields
            ' "<prod>-Import_Weld Progress-atrasada-<capture>.xls", where both parts are ddMMyyyy.
            ' GuardarDatasetProduccionClienteEnExcel rebuilds the same name.
            If modoAtrasada Then
                Dim sufijoCaptura As String = fechaCapturaFecha.ToString("ddMMyyyy", CultureInfo.InvariantCulture)
                nombreFichero = String.Concat(sufijoFecha, "-Import_Weld Progress-atrasada-", sufijoCaptura, ".xls")
            Else
                nombreFichero = String.Concat(sufijoFecha, "-Import_Weld Progress.xls")
            End If
            Dim rutaFichero As String = Path.Combine("C:\Solvirel_dodom\importacion_cliente\Import_Weld Progress", nombreFichero)

            Using cmd As New MySqlCommand("CALL sp_cliente_uniones_generar_dataset_produccion_fecha(@p_id_asunto, @p_fecha_produccion, @p_nombre_fichero, @p_ruta_fichero, @p_e_crear, @p_confirmar_dwir, @p_reutilizar_dwir_dia, @p_modo_atrasada, @p_fecha_captura)", conEx.conexion)
                cmd.CommandType = CommandType.Text
                cmd.CommandTimeout = 240
                cmd.Parameters.AddWithValue("@p_id_asunto", _imp._asunto)
                ' .Date drops any time component, so the procedure always receives midnight of the
                ' chosen day.
                cmd.Parameters.AddWithValue("@p_fecha_produccion", fechaProduccion.Date)
                cmd.Parameters.AddWithValue("@p_nombre_fichero", nombreFichero)
                cmd.Parameters.AddWithValue("@p_ruta_fichero", rutaFichero)
                cmd.Parameters.AddWithValue("@p_e_crear", If(_imp._auth_id, "sistema"))
                cmd.Parameters.AddWithValue("@p_confirmar_dwir", If(confirmarDwir, 1, 0))
                cmd.Parameters.AddWithValue("@p_reutilizar_dwir_dia", If(reutilizarDwirDia, 1, 0))
                cmd.Parameters.AddWithValue("@p_modo_atrasada", If(modoAtrasada, 1, 0))
                cmd.Parameters.AddWithValue("@p_fecha_captura", fechaCapturaFecha)

                Dim dsProduccion As New DataSet()
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dsProduccion)
                End Using

                For Each tablaOrigen As DataTable In dsProduccion.Tables
                    resultado.Tablas.Add(tablaOrigen.Copy())
                Next
            End Using

            ' The summary values are extracted the same way as in the resend method. A DBNull
            ' prefix replaces the default with an empty string, and the preview then shows the
            ' default again.
            Dim tablaResumen As DataTable = ObtenerTablaResumenProduccionCliente(resultado.Tablas)
            If tablaResumen IsNot Nothing AndAlso tablaResumen.Rows.Count > 0 Then
                Dim filaResumen As DataRow = tablaResumen.Rows(0)
                If tablaResumen.Columns.Contains("dwir_prefijo") Then
                    resultado.DwirPrefijo = Convert.ToString(filaResumen("dwir_prefijo"), CultureInfo.InvariantCulture)
                End If
                If tablaResumen.Columns.Contains("dwir_propuesto") Then
                    resultado.DwirPropuesto = Convert.ToString(filaResumen("dwir_propuesto"), CultureInfo.InvariantCulture)
                End If
                If tablaResumen.Columns.Contains("dwir_ultimo_usado") Then
                    resultado.DwirUltimoUsado = Convert.ToString(filaResumen("dwir_ultimo_usado"), CultureInfo.InvariantCulture)
                End If
                If tablaResumen.Columns.Contains("id_envio_lote") Then
                    Long.TryParse(Convert.ToString(filaResumen("id_envio_lote"), CultureInfo.InvariantCulture), resultado.IdEnvioLote)
                End If
                If tablaResumen.Columns.Contains("total_sin_colada_trace1") Then
                    Integer.TryParse(Convert.ToString(filaResumen("total_sin_colada_trace1"), CultureInfo.InvariantCulture), resultado.TotalSinColadaTrace1)
                End If
                If tablaResumen.Columns.Contains("total_sin_colada_trace2") Then
                    Integer.TryParse(Convert.ToString(filaResumen("total_sin_colada_trace2"), CultureInfo.InvariantCulture), resultado.TotalSinColadaTrace2)
                End If
            End If
        Finally
            CerrarConexionConsultaLarga(conEx)
        End Try
        ' NombreFichero is left unset; callers that need the name get it from the save step.
        Return resultado
    End Function

    ''' <summary>
    ''' Returns the first table that has both fecha_produccion and total_enviadas. A null list, or
    ''' no table with both columns, gives Nothing, and the callers then keep their default values.
    ''' </summary>
    Private Shared Function ObtenerTablaResumenProduccionCliente(tablas As IList(Of DataTable)) As DataTable
        If tablas Is Nothing Then
            Return Nothing
        End If
        For Each tabla In tablas
            If tabla IsNot Nothing AndAlso
               tabla.Columns.Contains("fecha_produccion") AndAlso
               tabla.Columns.Contains("total_enviadas") Then
                Return tabla
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a maximized modal form with a single-line summary strip above a read-only grid of the
    ''' dataset. It blocks until the user closes the form.
    ''' </summary>
    Private Function MostrarVistaPreviaProduccionClientePorFecha(dataset As DataTable, fechaProduccion As Date, dwirPrefijo As String, dwirPropuesto As String, dwirUltimoUsado As String, totalNoImportables As Integer, totalExportables As Integer, totalSinColadaTrace1 As Integer, totalSinColadaTrace2 As Integer, Optional modoAtrasada As Boolean = False, Optional fechaCaptura As Date? = Nothing, Optional totalSinWdump As Integer = 0, Optional incluirSinWdump As Boolean = False) As ProduccionClientePreviewOpciones
        Dim opciones As New ProduccionClientePreviewOpciones()
        Using preview As New Form()
            preview.Text = If(modoAtrasada, "Control cliente · Producción atrasada", "Control cliente · Producción por fecha")
            preview.StartPosition = FormStartPosition.CenterParent
            preview.WindowState = FormWindowState.Maximized

            Dim layout As New TableLayoutPanel()
            layout.Dock = DockStyle.Fill
            layout.ColumnCount = 1
            layout.RowCount = 2
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            ' The first row sizes itself to the info label; the second row takes all the remaining
            ' height for the grid.
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            Dim panelInfo As New FlowLayoutPanel()
            panelInfo.Dock = DockStyle.Fill
            panelInfo.AutoSize = True
            panelInfo.WrapContents = True
            panelInfo.Padding = New Padding(8, 6, 8, 6)

            Dim lblInfo As New Label()
            lblInfo.AutoSize = True
            lblInfo.Font = New Drawing.Font("Tahoma", 9, Drawing.FontStyle.Bold)
            lblInfo.Margin = New Padding(0, 8, 12, 0)

            ' Aviso coladas por trace
            Dim avisoTrace As String = ""
            ' The trace warning appears when either count is positive, and it always shows both
            ' counts. For example, 3 and 0 gives "Aviso coladas TRACE1: 3  |  TRACE2: 0".
            If totalSinColadaTrace1 > 0 OrElse totalSinColadaTrace2 > 0 Then
                avisoTrace = "  |  Aviso coladas TRACE1: " & totalSinColadaTrace1.ToString(CultureInfo.InvariantCulture) &
                             "  |  TRACE2: " & totalSinColadaTrace2.ToString(CultureInfo.InvariantCulture)
            End If

            ' Aviso soldaduras sin WDUMP
            Dim avisoSinWdump As String = ""
            If totalSinWdump > 0 Then
                ' The suffix tells the user whether the rows without WDUMP will go into the file
                ' ("incluidas") or be left out ("excluidas").
                avisoSinWdump = "  |  Sin WDUMP: " & totalSinWdump.ToString(CultureInfo.InvariantCulture) &
                                If(incluirSinWdump, " (incluidas)", " (excluidas)")
            End If

            ' In late mode the production date is shown as excluded, and a missing capture date
            ' falls back to the production date, as in the dataset call. A blank or whitespace
            ' prefix displays as "VT-SELRIRA".
            lblInfo.Text = "Total filas: " & dataset.Rows.Count.ToString(CultureInfo.InvariantCulture) &
                           "  |  No exportables: " & totalNoImportables.ToString(CultureInfo.InvariantCulture) &
                           "  |  A exportar: " & totalExportables.ToString(CultureInfo.InvariantCulture) &
                           avisoSinWdump &
                           avisoTrace &
                           If(modoAtrasada,
                              "  |  Modo: atrasada  |  Excluye prod: " & fechaProduccion.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) &
                              "  |  Captura: " & If(fechaCaptura.HasValue, fechaCaptura.Value.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture), fechaProduccion.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)),
                              "  |  Fecha producción: " & fechaProduccion.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)) &
                           "  |  Prefijo DWIR (contrato): " & If(String.IsNullOrWhiteSpace(dwirPrefijo), "VT-SELRIRA", dwirPrefijo) &
                           "  |  DWIR propuesto: " & If(String.IsNullOrWhiteSpace(dwirPropuesto), "(sin soldado / sin asignar)", dwirPropuesto) &
                           "  |  Último DWIR secuencia: " & If(String.IsNullOrWhiteSpace(dwirUltimoUsado), "(ninguno)", dwirUltimoUsado) &
                           "  |  (reutilización automática por zona y fecha de soldado)"

            Dim grid As New DataGridView()
            grid.Dock = DockStyle.Fill
            grid.ReadOnly = True
            grid.AllowUserToAddRows = False
            grid.AllowUserToDeleteRows = False
            grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            ' The grid is bound directly to the table, so it shows exactly the rows and columns
            ' passed in; read-only settings stop edits from reaching the data.
            grid.DataSource = dataset

            panelInfo.Controls.Add(lblInfo)
            layout.Controls.Add(panelInfo, 0, 0)
            layout.Controls.Add(grid, 0, 1)
            preview.Controls.Add(layout)
            ' ShowDialog(Me) centres the form on this one and blocks until it is closed; Using
            ' then disposes the form and its controls.
            preview.ShowDialog(Me)
        End Using
        Return opciones
    End Function

    ''' <summary>
    ''' Picks the detail table by its "ISO Number" and "Weld No." columns and returns the first
    ''' match, or Nothing.
    ''' </summary>
    Private Shared Function ObtenerTablaDatasetEnvioCliente(tablas As IList(Of DataTable)) As DataTable
        If tablas Is Nothing Then
            Return Nothing
        End If
        For Each tabla In tablas
            If tabla IsNot Nothing AndAlso tabla.Columns.Contains("ISO Number") AndAlso tabla.Columns.Contains("Weld No.") Then
                Return tabla
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>Filas excluidas salvo que se confirme incluir aviso sin WDUMP.</summary>
    Private Shared Function ContarFilasNoImportablesProduccion(dataset As DataTable, Optional incluirSinWdump As Boolean = False) As Integer
        ' When rows without WDUMP are included, nothing is excluded, so the count is 0. Otherwise
        ' the count equals the rows flagged without WDUMP.
        If incluirSinWdump Then
            Return 0
        End If
        Return ContarFilasSinWdumpProduccion(dataset)
    End Function

    ''' <summary>Avisos por soldaduras sin WDUMP.</summary>
    Private Shared Function ContarFilasSinWdumpProduccion(dataset As DataTable) As Integer
        ' With no Error column, or no rows, there is nothing to flag, so the result is 0.
        If dataset Is Nothing OrElse dataset.Rows.Count = 0 OrElse Not dataset.Columns.Contains("Error") Then
            Return 0
        End If
        Dim colError As DataColumn = dataset.Columns("Error")
        Dim total As Integer = 0
        For Each row As DataRow In dataset.Rows
            If EsFilaSinWdumpProduccion(row, colError) Then
                total += 1
            End If
        Next
        Return total
    End Function

    Private Shared Function ConstruirDatasetExportableProduccion(dataset As DataTable, Optional limpiarNaFechas As Boolean = True, Optional incluirSinWdump As Boolean = False) As DataTable
        If dataset Is Nothing Then
            Return Nothing
        End If

        ' Clone copies the columns and constraints but no rows, so even an empty input returns a
        ' table with the same schema.
        Dim resultado As DataTable = dataset.Clone()

        If dataset.Rows.Count = 0 Then
            Return resultado
        End If

        ' Without an Error column no row can be flagged, so every row is copied.
        If Not dataset.Columns.Contains("Error") Then
            For Each row As DataRow In dataset.Rows
                resultado.ImportRow(row)
            Next
            If limpiarNaFechas Then
                LimpiarNaFechasExportacionProduccion(resultado)
            End If
            Return resultado
        End If

        Dim colError As DataColumn = dataset.Columns("Error")
        For Each row As DataRow In dataset.Rows
            ' ImportRow copies the values and row state into the new table and leaves the source
            ' table unchanged.
            If Not EsFilaNoImportableProduccion(row, colError, incluirSinWdump) Then
                resultado.ImportRow(row)
            End If
        Next
        If incluirSinWdump Then
            ' Included rows lose their missing-WDUMP messages, so the exported file does not carry
            ' warnings for rows that were accepted.
            LimpiarAvisoSinWdumpExportacion(resultado)
        End If

        If limpiarNaFechas Then
            ' Runs after filtering, so only the exported rows are touched.
            LimpiarNaFechasExportacionProduccion(resultado)
        End If

        Return resultado
    End Function

    ''' <summary>Deja vacias las fechas marcadas como NA en las exportaciones del modulo produccion cliente.</summary>
    Private Shared Sub LimpiarNaFechasExportacionProduccion(dataset As DataTable)
        ' Listed date columns that the table lacks are skipped. Values are trimmed and compared
        ' without regard to case, so " na " becomes DBNull, while DBNull and real dates stay as
        ' they are.
        If dataset Is Nothing OrElse dataset.Rows.Count = 0 Then
            Return
        End If
        For Each columnName In ColumnasFechaProduccionCliente
            If Not dataset.Columns.Contains(columnName) Then
                Continue For
            End If
            Dim col As DataColumn = dataset.Columns(columnName)
            For Each row As DataRow In dataset.Rows
                Dim valor As String = If(row(col) Is DBNull.Value, "", Convert.ToString(row(col), CultureInfo.InvariantCulture).Trim())
                If String.Equals(valor, "NA", StringComparison.OrdinalIgnoreCase) Then
                    row(col) = DBNull.Value
                End If
            Next
        Next
    End Sub

    ''' <summary>Aviso "no existe en LorneRel" o "union no importable" en la columna Error.</summary>
    Private Shared Function EsFilaSinWdumpProduccion(row As DataRow, colError As DataColumn) As Boolean
        ' A row is flagged when its Error text contains either phrase anywhere, ignoring case. For
        ' example, "Union NO importable (ref)" matches, while null, DBNull and blank text do not.
        If row Is Nothing OrElse colError Is Nothing Then
            Return False
        End If
        Dim errorTexto As String = If(row(colError) Is DBNull.Value, "", Convert.ToString(row(colError), CultureInfo.InvariantCulture))
        If String.IsNullOrWhiteSpace(errorTexto) Then
            Return False
        End If
        Return errorTexto.IndexOf("no existe en LorneRel", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               errorTexto.IndexOf("union no importable", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Shared Function EsFilaNoImportableProduccion(row As DataRow, colError As DataColumn, Optional incluirSinWdump As Boolean = False) As Boolean
        ' Missing-WDUMP messages are the only reason a row is treated as non-importable, so
        ' including those rows leaves nothing to exclude.
        If incluirSinWdump Then
            Return False
        End If
        Return EsFilaSinWdumpProduccion(row, colError)
    End Function

    ''' <summary>Quita de la columna Error los avisos sin WDUMP de las filas incluidas en el fichero exportado.</summary>
    Private Shared Sub LimpiarAvisoSinWdumpExportacion(dataset As DataTable)
        If dataset Is Nothing OrElse dataset.Rows.Count = 0 OrElse Not dataset.Columns.Contains("Error") Then
            Return
        End If

        Dim colError As DataColumn = dataset.Columns("Error")
        ' A read-only Error column is left as it is rather than raising an error on assignment.
        If colError.ReadOnly Then
            Return
        End If

        For Each row As DataRow In dataset.Rows
            Dim errorActual As String = If(row(colError) Is DBNull.Value, "", Convert.ToString(row(colError), CultureInfo.InvariantCulture))
            If String.IsNullOrWhiteSpace(errorActual) Then
                Continue For
            End If

            ' The Error column holds several messages joined by " | ", so only the segments about
            ' missing WDUMP are dropped and the rest are kept. For example, "X | no existe en
            ' LorneRel" becomes "X", and a value left with no segments becomes DBNull.
            Dim partes() As String = errorActual.Split(New String() {" | "}, StringSplitOptions.None)
            ' Segments that are blank or whitespace-only are also dropped, so the rejoined text
            ' holds only real messages.
            Dim partesFiltradas() As String = partes.
                    Where(Function(t) Not String.IsNullOrWhiteSpace(t)).
                    Where(Function(t) t.IndexOf("no existe en LorneRel", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
                                    t.IndexOf("union no importable", StringComparison.OrdinalIgnoreCase) < 0).
                    ToArray()
            If partesFiltradas.Length = 0 Then
                row(colError) = DBNull.Value
            Else
                row(colError) = String.Join(" | ", partesFiltradas)
            End If
        Next
    End Sub

    Private Function GuardarDatasetProduccionClienteEnExcel(dataset As DataTable, fechaProduccion As Date, Optional modoAtrasada As Boolean = False, Optional fechaCaptura As Date? = Nothing) As String
        ' The name follows the same rules as in EjecutarDatasetProduccionClientePorFecha, with the
        ' capture suffix falling back to the production date. Writing the file is left to
        ' GuardarDatasetClienteEnExcel, whose string result is returned as is.
        Dim sufijoFecha As String = fechaProduccion.ToString("ddMMyyyy", CultureInfo.InvariantCulture)
        Dim nombreFicheroXls As String
        If modoAtrasada Then
            Dim sufijoCaptura As String = If(fechaCaptura.HasValue,
                                             fechaCaptura.Value.ToString("ddMMyyyy", CultureInfo.InvariantCulture),
                                             sufijoFecha)
            nombreFicheroXls = sufijoFecha & "-Import_Weld Progress-atrasada-" & sufijoCaptura & ".xls"
        Else
            nombreFicheroXls = sufijoFecha & "-Import_Weld Progress.xls"
        End If
        Return GuardarDatasetClienteEnExcel(dataset, nombreFicheroXls)
    End Function

End Class
