' Builds the Consulta7 panel for the "Faltantes" and "Distintos" modes: a header with a totals
' label and an action button, placed above a read-only grid bound to a DataTable. The per-row
' classification helpers decide whether a row can be written to the database, and whether as an
' insert or an update. Their counts drive both the label text and whether the button is enabled.
' On click, the handler gathers the rows (the whole table for Faltantes, only the selected rows
' for Distintos), works out the executing user, calls AplicarVolcadoConsulta7CaracteristicasBd,
' and refreshes the label and button when something changed. The SQL builders return an insert, a
' fill-holes update, an overwrite-differences update and a history copy, whose @-parameter names
' match the ones bound by ConfigurarParametrosVolcadoConsulta7.
Imports MySqlConnector
Imports System.Globalization


Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the finished layout. The lambdas below capture datos, modo, lblTotales, btn and
    ''' gridPanel, so each panel keeps its own copies and acts only on its own table.
    ''' </summary>
    Private Function CrearPanelFaseConsulta7(datos As DataTable, modo As Consulta7Modo) As Control
        ' Two rows in one column: the header row auto-sizes to its content and the grid row takes
        ' all the remaining height.
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim panelCabecera As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .WrapContents = False,
            .Padding = New Padding(4, 4, 4, 4)
        }

        ' The label and the button's Enabled flag both come from ResumirVolcadoConsulta7 over the
        ' same table, so they always agree when the panel is built.
        Dim lblTotales As New Label() With {
            .AutoSize = True,
            .Padding = New Padding(4, 6, 12, 6),
            .Font = New Drawing.Font("Tahoma", 9.0F, FontStyle.Bold),
            .Text = FormatearEtiquetaTotalesConsulta7Volcado(datos, modo)
        }

        Dim btn As New Button() With {
            .AutoSize = True,
            .Padding = New Padding(8, 4, 8, 4)
        }

        ' Only the button caption depends on the mode here; the write behaviour is chosen later,
        ' in the click handler.
        If modo = Consulta7Modo.Faltantes Then
            btn.Text = "Volcar faltantes WDUMP → BD"
        Else
            btn.Text = "Corregir distintos (solo filas seleccionadas)"
        End If

        ' Si no hay filas volcables, deshabilitar el botón para que la interfaz lo refleje
        btn.Enabled = ResumirVolcadoConsulta7(datos, modo).Volcables > 0

        panelCabecera.Controls.Add(lblTotales)
        panelCabecera.Controls.Add(btn)

        ' The grid is read-only because the button works on the bound DataRows and never on edited
        ' cells.
        Dim gridPanel As New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False
        }
        PrepararGridPreviewMando(gridPanel)

        ' These selection settings are assigned after PrepararGridPreviewMando, so they are the
        ' values in effect. Full-row multi-select lets FilasSeleccionadasDataGridConsulta7 read
        ' DataGridView.SelectedRows.
        If modo = Consulta7Modo.Distintos Then
            gridPanel.MultiSelect = True
            gridPanel.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            ' The orange highlighting of differing cells is wired up only in Distintos mode;
            ' Faltantes grids keep the default cell styles.
            AddHandler gridPanel.CellFormatting, AddressOf OnConsulta7DistintosCellFormatting
        End If

        gridPanel.DataSource = datos
        ' The column layout helpers run on every DataBindingComplete, so they are applied again
        ' each time the DataSource is rebound.
        AddHandler gridPanel.DataBindingComplete,
            Sub(s, e)
                ajustargridv2(gridPanel)
                AutoAjustarAnchoColumnasMando(gridPanel)
            End Sub

        AddHandler btn.Click,
            Sub(s, e)
                ' Starts from the captured gridPanel. If the button still sits in a
                ' FlowLayoutPanel inside a TableLayoutPanel, the first DataGridView in that layout
                ' is used instead; otherwise the captured grid stays.
                Dim grid = gridPanel
                If btn.Parent IsNot Nothing AndAlso TypeOf btn.Parent Is FlowLayoutPanel Then
                    Dim cab = DirectCast(btn.Parent, FlowLayoutPanel)
                    If cab.Parent IsNot Nothing AndAlso TypeOf cab.Parent Is TableLayoutPanel Then
                        Dim layoutCtrl = DirectCast(cab.Parent, TableLayoutPanel)
                        For Each ctrl As Control In layoutCtrl.Controls
                            If TypeOf ctrl Is DataGridView Then
                                grid = DirectCast(ctrl, DataGridView)
                                Exit For
                            End If
                        Next
                    End If
                End If

                Dim datosActuales As DataTable = Nothing

                ' Uses the table currently bound to the grid when it is a DataTable, so a rebound
                ' table wins over the one passed in when the panel was built. The original datos
                ' is only a fallback.
                If grid IsNot Nothing Then
                    datosActuales = TryCast(grid.DataSource, DataTable)
                End If

                If datosActuales Is Nothing Then
                    datosActuales = datos
                End If

                ' A Nothing filasSelec means "whole table": only Distintos fills this list, so
                ' Faltantes always dumps every row of datosActuales.
                Dim filasSelec As List(Of DataRow) = Nothing
                If modo = Consulta7Modo.Distintos Then
                    ' In Distintos mode nothing is written without a selection; the message box
                    ' returns early, before any database call.
                    If grid Is Nothing OrElse grid.SelectedRows.Count = 0 Then
                        MessageBox.Show(
                            "Seleccione una o más filas con diferencias en el grid.",
                            "Sin filas seleccionadas",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information
                        )
                        Exit Sub
                    End If

                    filasSelec = FilasSeleccionadasDataGridConsulta7(grid)
                End If

                Dim idUsuarioEjecutor As String = ""

                ' This value is written to e_crear by the database statements. Without
                ' FormLogin_Alterno it is the literal "Activo". If its label is empty,
                ' the label of the login form (Panel_Inicio) is used instead.
                If FormLogin_Alterno Is Nothing Then
                    idUsuarioEjecutor = "Activo"
                Else
                    If FormLogin_Alterno.lbldodo.Text = "" Then
                        idUsuarioEjecutor = Panel_Inicio.lbldodo.Text
                    Else
                        idUsuarioEjecutor = FormLogin_Alterno.lbldodo.Text
                    End If
                End If

                ' Both branches call AplicarVolcadoConsulta7CaracteristicasBd. The DataTable
                ' overload (below) casts the rows and forwards them to the row-sequence overload,
                ' so both paths end in the same routine.
                Dim rtaVolcado As ResultadoVolcadoConsulta7 = If(filasSelec IsNot Nothing, AplicarVolcadoConsulta7CaracteristicasBd(filasSelec, idUsuarioEjecutor, modo), AplicarVolcadoConsulta7CaracteristicasBd(datosActuales, idUsuarioEjecutor, modo))

                Dim msgCambios As String
                ' The rows, the label and the button are refreshed only when at least one record
                ' changed. With zero changes the header keeps its previous text and Enabled state.
                If rtaVolcado.TotalCambios > 0 Then
                    If filasSelec IsNot Nothing Then ActualizarFilasConsulta7TrasVolcado(filasSelec, modo) Else ActualizarFilasConsulta7TrasVolcado(datosActuales, modo)
                    ' The label and button are recomputed over the whole datosActuales table even
                    ' in Distintos mode, where only the selected rows were sent to the database.
                    lblTotales.Text = FormatearEtiquetaTotalesConsulta7Volcado(datosActuales, modo)
                    btn.Enabled = ResumirVolcadoConsulta7(datosActuales, modo).Volcables > 0
                    msgCambios =
                        "Se aplicaron cambios en BD:" &
                        Environment.NewLine & "• Características registradas (INSERT): " & rtaVolcado.RegistrosInsertados.ToString() &
                        Environment.NewLine & "• Características actualizadas (UPDATE): " & rtaVolcado.RegistrosActualizados.ToString() &
                        Environment.NewLine & "• Total de registros afectados: " & rtaVolcado.TotalCambios.ToString()
                Else
                    msgCambios = "No hubo cambios para aplicar en BD."
                End If

                ' The summary box is shown in every outcome that reaches this point, including "no
                ' changes".
                MessageBox.Show(
                    "Proceso de volcado finalizado." & vbCrLf &
                    msgCambios,
                    "Resumen de volcado",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information
                )
            End Sub

        ' Header goes in row 0 (auto-size) and the grid in row 1 (100%), matching the RowStyles
        ' added above.
        layout.Controls.Add(panelCabecera, 0, 0)
        layout.Controls.Add(gridPanel, 0, 1)
        Return layout
    End Function

    ''' <summary>
    ''' CellFormatting also fires for header cells, which have a negative row or column index, so
    ''' these out-of-range indexes are filtered before any row is read.
    ''' </summary>
    Private Shared Sub OnConsulta7DistintosCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        Dim grid = TryCast(sender, DataGridView)
        If grid Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse
               e.RowIndex >= grid.Rows.Count OrElse e.ColumnIndex >= grid.Columns.Count Then
            Exit Sub
        End If

        Dim row = grid.Rows(e.RowIndex)
        If row.IsNewRow OrElse row.DataBoundItem Is Nothing Then
            Exit Sub
        End If

        ' Only rows bound through a DataRowView, whose table has a non-null campos_distintos
        ' value, can be highlighted; every other row keeps its normal style.
        Dim rowView = TryCast(row.DataBoundItem, DataRowView)
        If rowView Is Nothing OrElse rowView.Row Is Nothing OrElse
               Not rowView.Row.Table.Columns.Contains("campos_distintos") OrElse
               rowView.Row.IsNull("campos_distintos") Then
            Exit Sub
        End If

        ' campos_distintos holds a semicolon-separated list of field keys, such as
        ' "diametro;material". A blank value means nothing is highlighted in that row.
        Dim camposDistintos = Convert.ToString(rowView.Row("campos_distintos"), CultureInfo.InvariantCulture).Trim()
        If camposDistintos = "" OrElse Not ColumnaConsulta7ResaltaPorCampoDistinto(grid.Columns(e.ColumnIndex).Name, camposDistintos) Then
            Exit Sub
        End If

        ' Both the normal and the selected colours are set, with black text in each, so a
        ' differing cell stays marked and readable when its row is selected.
        e.CellStyle.BackColor = ColorConsulta7CeldaDistinta
        e.CellStyle.SelectionBackColor = ColorConsulta7CeldaDistintaSeleccion
        e.CellStyle.ForeColor = Color.Black
        e.CellStyle.SelectionForeColor = Color.Black
    End Sub

    ''' <summary>
    ''' Maps field keys to the WDUMP and BD columns that display them. For example, with "diametro;
    ''' material", the column "material_txt_bd" returns True on the second key. The campos_distintos
    ''' column itself is highlighted whenever the value is non-blank, and unknown keys are ignored.
    ''' </summary>
    Private Shared Function ColumnaConsulta7ResaltaPorCampoDistinto(nombreColumna As String, camposDistintos As String) As Boolean
        If String.IsNullOrWhiteSpace(nombreColumna) OrElse String.IsNullOrWhiteSpace(camposDistintos) Then
            Return False
        End If

        If String.Equals(nombreColumna, "campos_distintos", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        ' Splitting drops empty entries, and each key is trimmed and lower-cased, so " Diametro
        ' ;;" still matches the "diametro" case.
        For Each campoBruto In camposDistintos.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            Select Case campoBruto.Trim().ToLowerInvariant()
                Case "diametro"
                    If NombreColumnaIgualConsulta7(nombreColumna, "dia_inch_wdump", "diametro_pulgadas_bd", "diametro_centesimal_bd") Then
                        Return True
                    End If
                Case "schedule"
                    If NombreColumnaIgualConsulta7(nombreColumna, "thickness_wdump", "schedule_txt_bd") Then
                        Return True
                    End If
                Case "material"
                    If NombreColumnaIgualConsulta7(nombreColumna, "material_type_wdump", "material_txt_bd") Then
                        Return True
                    End If
                Case "especificacion"
                    If NombreColumnaIgualConsulta7(nombreColumna, "service_class_wdump", "especificacion_txt_bd") Then
                        Return True
                    End If
                Case "tipo_union"
                    If NombreColumnaIgualConsulta7(nombreColumna, "weld_type_wdump", "tipo_union_txt_bd") Then
                        Return True
                    End If
                Case "ubicacion"
                    If NombreColumnaIgualConsulta7(nombreColumna, "weld_cat_wdump", "ubicacion_txt_bd") Then
                        Return True
                    End If
            End Select
        Next

        Return False
    End Function

    ''' <summary>
    ''' Ordinal case-insensitive match against any candidate; with no candidates it returns False.
    ''' </summary>
    Private Shared Function NombreColumnaIgualConsulta7(nombreColumna As String, ParamArray candidatos() As String) As Boolean
        For Each candidato In candidatos
            If String.Equals(nombreColumna, candidato, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Per-table counters. Volcables is always Inserts + Updates. SinResolverCatalogo and SinCasar
    ''' are counted separately, so one row can add to several counters.
    ''' </summary>
    Private Structure ResumenVolcadoConsulta7
        Public TotalFilas As Integer
        Public Volcables As Integer
        Public Inserts As Integer
        Public Updates As Integer
        Public SinResolverCatalogo As Integer
        Public SinCasar As Integer
    End Structure

    ''' <summary>
    ''' A Nothing table yields all-zero counters, which leaves the button disabled.
    ''' </summary>
    Private Shared Function ResumirVolcadoConsulta7(datos As DataTable, modo As Consulta7Modo) As ResumenVolcadoConsulta7
        If datos Is Nothing Then
            Return New ResumenVolcadoConsulta7()
        End If

        Return ResumirVolcadoConsulta7Filas(datos.Rows.Cast(Of DataRow)(), modo)
    End Function

    ''' <summary>
    ''' Counts over any row sequence. Null rows, deleted rows and rows without a Table are skipped
    ''' and do not add to TotalFilas.
    ''' </summary>
    Private Shared Function ResumirVolcadoConsulta7Filas(filas As IEnumerable(Of DataRow), modo As Consulta7Modo) As ResumenVolcadoConsulta7
        Dim r As New ResumenVolcadoConsulta7()
        If filas Is Nothing Then
            Return r
        End If

        Dim fila As DataRow = Nothing
        For Each fila In filas
            If fila Is Nothing OrElse fila.RowState = DataRowState.Deleted OrElse fila.Table Is Nothing Then
                Continue For
            End If

            r.TotalFilas += 1

            ' A row counts as having unresolved catalogue fields when campos_no_resueltos holds
            ' any non-blank text.
            If fila.Table.Columns.Contains("campos_no_resueltos") AndAlso
               Not fila.IsNull("campos_no_resueltos") AndAlso
               Convert.ToString(fila("campos_no_resueltos"), CultureInfo.InvariantCulture).Trim() <> "" Then
                r.SinResolverCatalogo += 1
            End If

            ' A row is "sin casar" when casado_por, trimmed, equals SIN_CASAR in any letter case.
            If fila.Table.Columns.Contains("casado_por") AndAlso
               Not fila.IsNull("casado_por") AndAlso
               String.Equals(Convert.ToString(fila("casado_por"), CultureInfo.InvariantCulture).Trim(), "SIN_CASAR", StringComparison.OrdinalIgnoreCase) Then
                r.SinCasar += 1
            End If

            ' ClasificarFilaVolcadoConsulta7 returns "insert", "update" or "". An empty string
            ' adds nothing beyond TotalFilas and the two counters above.
            Dim op = ClasificarFilaVolcadoConsulta7(fila, modo)
            If op = "insert" Then
                r.Volcables += 1
                r.Inserts += 1
            ElseIf op = "update" Then
                r.Volcables += 1
                r.Updates += 1
            End If
        Next

        Return r
    End Function

    ''' <summary>
    ''' Collects the DataRows behind the selected grid rows. The new-row placeholder and rows not
    ''' bound through a DataRowView are skipped, so the list can be shorter than SelectedRows.
    ''' </summary>
    Private Shared Function FilasSeleccionadasDataGridConsulta7(dgv As DataGridView) As List(Of DataRow)
        Dim filas As New List(Of DataRow)()
        If dgv Is Nothing Then
            Return filas
        End If

        For Each fila As DataGridViewRow In dgv.SelectedRows
            If fila Is Nothing OrElse fila.IsNewRow Then
                Continue For
            End If

            Dim vista = TryCast(fila.DataBoundItem, DataRowView)
            If vista IsNot Nothing AndAlso vista.Row IsNot Nothing Then
                filas.Add(vista.Row)
            End If
        Next

        Return filas
    End Function

    ''' <summary>
    ''' Builds the header text, for example "Faltantes · Total filas: 10  |  Volcables a BD: 4 (ins:
    ''' 1, upd: 3)". The catalogue and "sin casar" parts are appended only when their counts are
    ''' above zero.
    ''' </summary>
    Private Shared Function FormatearEtiquetaTotalesConsulta7Volcado(datos As DataTable, modo As Consulta7Modo) As String
        Dim r = ResumirVolcadoConsulta7(datos, modo)
        Dim etiquetaModo As String = If(modo = Consulta7Modo.Faltantes, "Faltantes", "Distintos")
        Dim s As String =
            etiquetaModo & " · Total filas: " & r.TotalFilas.ToString(CultureInfo.InvariantCulture) &
            "  |  Volcables a BD: " & r.Volcables.ToString(CultureInfo.InvariantCulture) &
            " (ins: " & r.Inserts.ToString(CultureInfo.InvariantCulture) &
            ", upd: " & r.Updates.ToString(CultureInfo.InvariantCulture) & ")"
        If modo = Consulta7Modo.Distintos Then
            s &= "  |  Corregir: solo filas seleccionadas  |  Naranja = celdas distintas WDUMP↔BD"
        End If
        If r.SinResolverCatalogo > 0 Then
            s &= "  |  Catálogo sin resolver: " & r.SinResolverCatalogo.ToString(CultureInfo.InvariantCulture)
        End If
        If r.SinCasar > 0 Then
            s &= "  |  Sin casar a unión: " & r.SinCasar.ToString(CultureInfo.InvariantCulture)
        End If
        Return s
    End Function

    ''' <summary>
    ''' A BD id is treated as a hole when its column is missing, when LeerEnteroOpcionalCelda
    ''' returns no value, or when the value is zero or negative.
    ''' </summary>
    Private Shared Function EnteroCaracteristicaBdHueco(r As DataRow, nombreColumna As String) As Boolean
        If Not r.Table.Columns.Contains(nombreColumna) Then
            Return True
        End If

        Dim n = LeerEnteroOpcionalCelda(r, nombreColumna)
        Return Not n.HasValue OrElse n.Value <= 0
    End Function

    ''' <summary>
    ''' True only when a resolved id is present, the BD id is positive, and the two differ: BD 5
    ''' with resolved 7 gives True, while BD 0 gives False. A hole is therefore never counted as
    ''' "distinto".
    ''' </summary>
    Private Shared Function EnteroCaracteristicaBdDistinto(r As DataRow, columnaBd As String, columnaResuelto As String) As Boolean
        Dim resuelto = LeerEnteroOpcionalCelda(r, columnaResuelto)
        If Not resuelto.HasValue Then
            Return False
        End If

        Dim bd = LeerEnteroOpcionalCelda(r, columnaBd)
        If Not bd.HasValue OrElse bd.Value <= 0 Then
            Return False
        End If

        Return bd.Value <> resuelto.Value
    End Function

    ''' <summary>
    ''' Faltantes rule: the resolved id must be positive (a missing value counts as 0), and the BD
    ''' value must be a hole. Resolved 12 with BD null gives True; resolved null gives False.
    ''' </summary>
    Private Shared Function CampoConsulta7FaltanteVolcable(r As DataRow, columnaBd As String, columnaResuelto As String) As Boolean
        If LeerEnteroOpcionalCelda(r, columnaResuelto).GetValueOrDefault() <= 0 Then
            Return False
        End If
        Return EnteroCaracteristicaBdHueco(r, columnaBd)
    End Function

    ''' <summary>
    ''' Distintos needs both a numeric id difference and, for the known columns, a textual WDUMP/BD
    ''' difference, so ids that differ while showing the same text are not dumped.
    ''' </summary>
    Private Shared Function CampoConsulta7DistintoVolcable(r As DataRow, columnaBd As String, columnaResuelto As String) As Boolean
        If Not EnteroCaracteristicaBdDistinto(r, columnaBd, columnaResuelto) Then
            Return False
        End If
        Return TextoCampoConsulta7DistintoEnFila(r, columnaBd)
    End Function

    ''' <summary>
    ''' Pairs each BD id column with its WDUMP and BD text columns. An unlisted column returns True,
    ''' so for it the id difference alone decides.
    ''' </summary>
    Private Shared Function TextoCampoConsulta7DistintoEnFila(r As DataRow, columnaBd As String) As Boolean
        Select Case columnaBd
            Case "diametro_bd_id"
                ' A diameter whose text differs is still left out when the WDUMP inch value equals
                ' the BD centesimal number, as checked by DiametroWdumpEquivaleCentesimalBd.
                Return TextoWdumpBdDistinto(r, "dia_inch_wdump", "diametro_pulgadas_bd") AndAlso
                    Not DiametroWdumpEquivaleCentesimalBd(r)
            Case "schedule_bd_id"
                Return TextoWdumpBdDistinto(r, "thickness_wdump", "schedule_txt_bd")
            Case "material_bd_id"
                Return TextoWdumpBdDistinto(r, "material_type_wdump", "material_txt_bd")
            Case "cod_especificacion_bd_id"
                Return TextoWdumpBdDistinto(r, "service_class_wdump", "especificacion_txt_bd")
            Case "tipo_union_bd_id"
                Return TextoWdumpBdDistinto(r, "weld_type_wdump", "tipo_union_txt_bd")
            Case "zona_trabajo_bd_id"
                Return TextoWdumpBdDistinto(r, "weld_cat_wdump", "ubicacion_txt_bd")
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' A missing or blank WDUMP text means there is nothing to correct from, so the result is
    ''' False. A missing or blank BD text counts as different. Otherwise the trimmed values are
    ''' compared ignoring case, so "SCH40" and "sch40" are equal.
    ''' </summary>
    Private Shared Function TextoWdumpBdDistinto(r As DataRow, columnaWdump As String, columnaBdTxt As String) As Boolean
        If r Is Nothing OrElse r.Table Is Nothing Then
            Return False
        End If
        If Not r.Table.Columns.Contains(columnaWdump) OrElse r.IsNull(columnaWdump) Then
            Return False
        End If

        Dim wdump = Convert.ToString(r(columnaWdump), CultureInfo.InvariantCulture).Trim()
        If wdump = "" Then
            Return False
        End If

        Dim bd As String = ""
        If r.Table.Columns.Contains(columnaBdTxt) AndAlso Not r.IsNull(columnaBdTxt) Then
            bd = Convert.ToString(r(columnaBdTxt), CultureInfo.InvariantCulture).Trim()
        End If
        If bd = "" Then
            Return True
        End If

        Return Not String.Equals(wdump, bd, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Compares the WDUMP diameter with diametro_centesimal_bd as decimals. Commas become dots
    ''' before invariant parsing, so "2,5" and "2.50" both round to 2.5000 and are equal. Any
    ''' missing or unparseable value returns False, which leaves the text difference in force.
    ''' </summary>
    Private Shared Function DiametroWdumpEquivaleCentesimalBd(r As DataRow) As Boolean
        If r Is Nothing OrElse r.Table Is Nothing Then
            Return False
        End If
        If Not r.Table.Columns.Contains("dia_inch_wdump") OrElse r.IsNull("dia_inch_wdump") Then
            Return False
        End If
        If Not r.Table.Columns.Contains("diametro_centesimal_bd") OrElse r.IsNull("diametro_centesimal_bd") Then
            Return False
        End If

        Dim wdump = Convert.ToString(r("dia_inch_wdump"), CultureInfo.InvariantCulture).Trim().Replace(","c, "."c)
        Dim bdCent = Convert.ToString(r("diametro_centesimal_bd"), CultureInfo.InvariantCulture).Trim().Replace(","c, "."c)

        Dim vWdump As Decimal
        If Not Decimal.TryParse(wdump, NumberStyles.Number, CultureInfo.InvariantCulture, vWdump) Then
            Return False
        End If

        Dim vBd As Decimal
        If Not Decimal.TryParse(bdCent, NumberStyles.Number, CultureInfo.InvariantCulture, vBd) Then
            Return False
        End If

        Return Decimal.Compare(Decimal.Round(vWdump, 4), Decimal.Round(vBd, 4)) = 0
    End Function

    ''' <summary>
    ''' Selects the per-field rule by mode: Faltantes fills holes and Distintos overwrites differing
    ''' positive ids.
    ''' </summary>
    Private Shared Function CampoConsulta7VolcablePorModo(r As DataRow, modo As Consulta7Modo, columnaBd As String, columnaResuelto As String) As Boolean
        If modo = Consulta7Modo.Faltantes Then
            Return CampoConsulta7FaltanteVolcable(r, columnaBd, columnaResuelto)
        End If
        Return CampoConsulta7DistintoVolcable(r, columnaBd, columnaResuelto)
    End Function

    ''' <summary>
    ''' Checks the six characteristic fields in a fixed order and stops at the first one that can be
    ''' dumped; one field is enough to make the whole row dumpable.
    ''' </summary>
    Private Shared Function FilaConsulta7TieneCamposVolcables(r As DataRow, modo As Consulta7Modo) As Boolean
        If CampoConsulta7VolcablePorModo(r, modo, "diametro_bd_id", "id_diametro_resuelto") Then Return True
        If CampoConsulta7VolcablePorModo(r, modo, "schedule_bd_id", "id_schedule_resuelto") Then Return True
        If CampoConsulta7VolcablePorModo(r, modo, "material_bd_id", "id_material_resuelto") Then Return True
        If CampoConsulta7VolcablePorModo(r, modo, "cod_especificacion_bd_id", "id_especificacion_resuelto") Then Return True
        If CampoConsulta7VolcablePorModo(r, modo, "tipo_union_bd_id", "id_tipo_union_resuelto") Then Return True
        If CampoConsulta7VolcablePorModo(r, modo, "zona_trabajo_bd_id", "id_ubicacion_resuelto") Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns "" for rows that cannot be dumped. id_union must parse as a positive integer under
    ''' NumberStyles.Integer, so "0", "abc" and "12.0" are all rejected.
    ''' </summary>
    Private Shared Function ClasificarFilaVolcadoConsulta7(r As DataRow, modo As Consulta7Modo) As String
        If r Is Nothing OrElse r.Table Is Nothing Then
            Return ""
        End If

        If Not r.Table.Columns.Contains("id_union") OrElse r.IsNull("id_union") Then
            Return ""
        End If

        Dim vId As Integer
        If Not Integer.TryParse(Convert.ToString(r("id_union"), CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, vId) OrElse vId <= 0 Then
            Return ""
        End If

        If Not FilaConsulta7TieneCamposVolcables(r, modo) Then
            Return ""
        End If

        ' Distintos only corrects characteristic rows that already exist, so a dumpable row there
        ' is always an update.
        If modo = Consulta7Modo.Distintos Then
            Return "update"
        End If

        ' In Faltantes mode only the clasificacion CASADA_SIN_FILA_CARACT (any letter case)
        ' becomes an insert; every other dumpable row is an update.
        Dim clas As String = ""
        If r.Table.Columns.Contains("clasificacion") AndAlso Not r.IsNull("clasificacion") Then
            clas = Convert.ToString(r("clasificacion"), CultureInfo.InvariantCulture).Trim()
        End If

        If String.Equals(clas, "CASADA_SIN_FILA_CARACT", StringComparison.OrdinalIgnoreCase) Then
            Return "insert"
        End If
        Return "update"
    End Function

    ''' <summary>
    ''' Binds the parameters used by the insert and update statements by name. The optional ids go
    ''' through ParametroEnteroOpcional, and idDatosCaracteristicas defaults to Nothing when the
    ''' caller omits it.
    ''' </summary>
    Private Shared Sub ConfigurarParametrosVolcadoConsulta7(
            cmd As MySqlCommand,
            idUnion As Integer,
            authId As String,
            idDiametro As Integer?,
            idSchedule As Integer?,
            idMaterial As Integer?,
            idEspecificacion As Integer?,
            idTipoUnion As Integer?,
            idUbicacion As Integer?,
            Optional idDatosCaracteristicas As Integer? = Nothing)

        cmd.Parameters.AddWithValue("@u", idUnion)
        cmd.Parameters.AddWithValue("@diam", ParametroEnteroOpcional(idDiametro))
        cmd.Parameters.AddWithValue("@sch", ParametroEnteroOpcional(idSchedule))
        cmd.Parameters.AddWithValue("@mat", ParametroEnteroOpcional(idMaterial))
        cmd.Parameters.AddWithValue("@esp", ParametroEnteroOpcional(idEspecificacion))
        cmd.Parameters.AddWithValue("@tu", ParametroEnteroOpcional(idTipoUnion))
        cmd.Parameters.AddWithValue("@ub", ParametroEnteroOpcional(idUbicacion))
        cmd.Parameters.AddWithValue("@e", authId)
        cmd.Parameters.AddWithValue("@id_caract", ParametroEnteroOpcional(idDatosCaracteristicas))
    End Sub

    Private Shared Function SqlCopiarHistoricoCaracteristicasUnion(camposInsert As String) As String
        Return "INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (" & camposInsert & ") " &
            "SELECT " & camposInsert.Replace("`e_eliminar`", "@e_hist").Replace("`f_eliminar`", "NOW()") & " " &
            "FROM gstpr_wm_datos_caracteristicas_union_generales " &
            "WHERE f_eliminar IS NULL AND id_datos_caracteristicas_union = @id_caract"
    End Function

    Private Shared Function SqlInsertVolcadoConsulta7Caracteristicas() As String
        Return "INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, diametro, `schedule`, material, cod_especificacion, tipo_union, zona_trabajo, e_crear, f_crear) " &
            "SELECT @u, @diam, @sch, @mat, @esp, @tu, @ub, @e, NOW() FROM DUAL " &
            "WHERE NOT EXISTS ( " &
            " SELECT 1 FROM gstpr_wm_datos_caracteristicas_union_generales g " &
            "  WHERE g.f_eliminar IS NULL AND g.id_union = @u)"
    End Function

    Private Shared Function SqlUpdateVolcadoConsulta7CaracteristicasFaltantes() As String
        Return "UPDATE gstpr_wm_datos_caracteristicas_union_generales SET " &
                "diametro = CASE WHEN (diametro IS NULL OR diametro <= 0) AND @diam IS NOT NULL THEN @diam ELSE diametro END, " &
                "`schedule` = CASE WHEN (`schedule` IS NULL OR `schedule` <= 0) AND @sch IS NOT NULL THEN @sch ELSE `schedule` END, " &
                "material = CASE WHEN (material IS NULL OR material <= 0) AND @mat IS NOT NULL THEN @mat ELSE material END, " &
                "cod_especificacion = CASE WHEN (cod_especificacion IS NULL OR cod_especificacion <= 0) AND @esp IS NOT NULL THEN @esp ELSE cod_especificacion END, " &
                "tipo_union = CASE WHEN (tipo_union IS NULL OR tipo_union <= 0) AND @tu IS NOT NULL THEN @tu ELSE tipo_union END, " &
                "zona_trabajo = CASE WHEN (zona_trabajo IS NULL OR zona_trabajo <= 0) AND @ub IS NOT NULL THEN @ub ELSE zona_trabajo END, " &
                "e_crear = @e, f_crear = NOW() " &
                "WHERE f_eliminar IS NULL AND id_datos_caracteristicas_union = @id_caract AND ( " &
                " ((diametro IS NULL OR diametro <= 0) AND @diam IS NOT NULL) " &
                "  OR ((`schedule` IS NULL OR `schedule` <= 0) AND @sch IS NOT NULL) " &
                "  OR ((material IS NULL OR material <= 0) AND @mat IS NOT NULL) " &
                "  OR ((cod_especificacion IS NULL OR cod_especificacion <= 0) AND @esp IS NOT NULL) " &
                "  OR ((tipo_union IS NULL OR tipo_union <= 0) AND @tu IS NOT NULL) " &
                "  OR ((zona_trabajo IS NULL OR zona_trabajo <= 0) AND @ub IS NOT NULL))"
    End Function

    Private Shared Function SqlUpdateVolcadoConsulta7CaracteristicasDistintos() As String
        Return "UPDATE gstpr_wm_datos_caracteristicas_union_generales SET " &
                "diametro = CASE WHEN @diam IS NOT NULL AND diametro IS NOT NULL AND diametro > 0 AND diametro <> @diam THEN @diam ELSE diametro END, " &
                "`schedule` = CASE WHEN @sch IS NOT NULL AND `schedule` IS NOT NULL AND `schedule` > 0 AND `schedule` <> @sch THEN @sch ELSE `schedule` END, " &
                "material = CASE WHEN @mat IS NOT NULL AND material IS NOT NULL AND material > 0 AND material <> @mat THEN @mat ELSE material END, " &
                "cod_especificacion = CASE WHEN @esp IS NOT NULL AND cod_especificacion IS NOT NULL AND cod_especificacion > 0 AND cod_especificacion <> @esp THEN @esp ELSE cod_especificacion END, " &
                "tipo_union = CASE WHEN @tu IS NOT NULL AND tipo_union IS NOT NULL AND tipo_union > 0 AND tipo_union <> @tu THEN @tu ELSE tipo_union END, " &
                "zona_trabajo = CASE WHEN @ub IS NOT NULL AND zona_trabajo IS NOT NULL AND zona_trabajo > 0 AND zona_trabajo <> @ub THEN @ub ELSE zona_trabajo END, " &
                "e_crear = @e, f_crear = NOW() " &
                "WHERE f_eliminar IS NULL AND id_datos_caracteristicas_union = @id_caract AND ( " &
                " (@diam IS NOT NULL AND diametro IS NOT NULL AND diametro > 0 AND diametro <> @diam) " &
                "  OR (@sch IS NOT NULL AND `schedule` IS NOT NULL AND `schedule` > 0 AND `schedule` <> @sch) " &
                "  OR (@mat IS NOT NULL AND material IS NOT NULL AND material > 0 AND material <> @mat) " &
                "  OR (@esp IS NOT NULL AND cod_especificacion IS NOT NULL AND cod_especificacion > 0 AND cod_especificacion <> @esp) " &
                "  OR (@tu IS NOT NULL AND tipo_union IS NOT NULL AND tipo_union > 0 AND tipo_union <> @tu) " &
                "  OR (@ub IS NOT NULL AND zona_trabajo IS NOT NULL AND zona_trabajo > 0 AND zona_trabajo <> @ub))"
    End Function

    ''' <summary>
    ''' A Nothing table returns an empty result without touching the database; otherwise every row
    ''' is forwarded to the row-sequence overload.
    ''' </summary>
    Private Function AplicarVolcadoConsulta7CaracteristicasBd(datos As DataTable, authId As String, modo As Consulta7Modo) As ResultadoVolcadoConsulta7
        If datos Is Nothing Then
            Return New ResultadoVolcadoConsulta7()
        End If

        Return AplicarVolcadoConsulta7CaracteristicasBd(datos.Rows.Cast(Of DataRow)(), authId, modo)
    End Function

End Class
