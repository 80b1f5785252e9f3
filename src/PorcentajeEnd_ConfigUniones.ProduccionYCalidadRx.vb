' Loads one production row for the selected union and builds read-only panels from it, then
' handles the union's Rx/PAUT technique, notes and welder-aptitude grids. CargarCacheProduccion
' stores the row in _cacheProd. PintarProduccionRo, EsUnionBridadaCache and
' ActualizarResumenInferior all read that cached row, so it must be loaded for the current union
' before they run. FamiliaProduccion sorts the row into a family, and that family decides which
' blocks are drawn and whether the technique can be edited. CargarCalidadRx fills
' _cacheTecEfectiva, which the bottom summary then prints. Saving an override writes it, syncs it,
' reloads the technique and rebuilds the summary.
Imports System.Globalization
Imports System.Text

Partial Public Class PorcentajeEnd_ConfigUniones
    Inherits System.Windows.Forms.Form

#Region "Campos"

#End Region

#Region "Contraste lornerel"
    ''' <summary>
    ''' Passes Nothing as the second value, so the box always gets the neutral grey style and never
    ''' the contrast style.
    ''' </summary>
    Private Shared Sub SetEpTxt(tb As TextBox, valor As String)
        SetEpContraste(tb, valor, Nothing)
    End Sub

    ''' <summary>
    ''' Fills the box with the first value, or an em dash when that value is blank. The box turns
    ''' red and bold only when both values are non-blank and differ ignoring case. For example, "A1"
    ''' against "A2" is highlighted, while "abc" against "ABC" stays grey. A new Font is built on
    ''' each call.
    ''' </summary>
    Private Shared Sub SetEpContraste(tb As TextBox, valorEp As String, valorNd As String)
        If tb Is Nothing Then Return
        Dim e As String = If(valorEp, "").Trim()
        tb.Text = If(e.Length = 0, "—", e)
        Dim n As String = If(valorNd, "").Trim()
        Dim distintos = e.Length > 0 AndAlso n.Length > 0 AndAlso valorNd IsNot Nothing AndAlso
                        Not String.Equals(e, n, StringComparison.OrdinalIgnoreCase)
        If distintos Then
            tb.ForeColor = Color.FromArgb(160, 40, 40)
            tb.Font = New Font("Tahoma", 7.5F, FontStyle.Bold)
            tb.BackColor = Color.FromArgb(255, 240, 240)
        Else
            tb.ForeColor = Color.FromArgb(60, 60, 60)
            tb.Font = New Font("Tahoma", 7.5F, FontStyle.Regular)
            tb.BackColor = Color.FromArgb(245, 245, 245)
        End If
    End Sub
#End Region

#Region "Producción · RO (JalnoVio) + labels · lornerel al lado"
    ''' <summary>
    ''' Clears the panels and the cache first. An early return or an exception therefore leaves
    ''' _cacheProd as Nothing, which makes later painting draw nothing and makes EsUnionBridadaCache
    ''' return False.
    ''' </summary>
    Private Sub CargarCacheProduccion(idUnion As Integer)
        LimpiarLabelsProd()
        _cacheProd = Nothing
        If idUnion <= 0 OrElse _funcionesUi Is Nothing OrElse tlpProdBloques Is Nothing Then Return

        Try
            Dim dt = _funcionesUi.Consulta_datatable(PorcentajeEndConfigUnionesConsultasUnion.SqlProduccionUnion(_asunto, idUnion))

            ' The label was already reset by LimpiarLabelsProd, so it is overwritten here only to
            ' report that no row came back.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                lblProdMeta.Text = "Sin fila de unión"
                Return
            End If

            Dim r As DataRow = dt.Rows(0)
            ' Only the first row is used, even if the query returns more than one.
            _cacheProd = r

            Dim tu = FmtTxt(r("cod_tipo_union"))
            Dim fam = FamiliaProduccion(r)
            ' Checks whether the joined production id is null. This marks a union that has a type
            ' but no production record yet.
            Dim sinProd As Boolean = (r("id_datos_produccion_union") Is Nothing OrElse IsDBNull(r("id_datos_produccion_union")))
            ' Builds text such as "Familia: Soldada · TU X · (sin producción) · RO". Each optional
            ' part is left out when it has no value.
            lblProdMeta.Text = "Familia: " & fam &
                               If(tu.Length > 0, " · TU " & tu, "") &
                               If(sinProd, " · (sin producción)", "") &
                               " · RO"
        Catch ex As Exception
            If lblProdMeta IsNot Nothing Then lblProdMeta.Text = "Error producción: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the block table from _cacheProd alone. The table is cleared before the null check,
    ''' so a missing cache leaves it empty rather than stale.
    ''' </summary>
    Private Sub PintarProduccionRo()
        If tlpProdBloques Is Nothing Then Return
        Funciones.LimpiarYLiberarControles(tlpProdBloques)
        tlpProdBloques.RowStyles.Clear()
        tlpProdBloques.RowCount = 0
        If _cacheProd Is Nothing Then Return

        Try
            Dim r As DataRow = _cacheProd
            Dim fam As String = FamiliaProduccion(r)
            ' The three flags are independent. A family can get several groups, for example a
            ' Bridada union gets both Embridado and Par de apriete.
            Dim showSold As Boolean = MostrarBloqueSoldadura(r, fam)
            Dim showEmb As Boolean = MostrarBloqueEmbridado(r, fam)
            Dim showApr As Boolean = MostrarBloqueApriete(r, fam)

            ' The welding group adds four fixed blocks. Punteado is added only when there is a
            ' tack welder name or a valid tack date.
            If showSold Then
                AgregarBloqueProd("Soldador", {
                    Tuple.Create("Código", FmtDash(r("soldador_cod")), EpVal("ep_soldador")),
                    Tuple.Create("Nombre", FmtDash(r("soldador_nombre")), ""),
                    Tuple.Create("Fecha soldado", FmtFecha(r("fecha_soldado")), EpVal("ep_weld_date"))
                })
                AgregarBloqueProd("Tubero", {
                    Tuple.Create("Código", FmtDash(r("tubero_cod")), ""),
                    Tuple.Create("Nombre", FmtDash(r("tubero_nombre")), ""),
                    Tuple.Create("Fecha armado", FmtFecha(r("fecha_armado")), "")
                })
                AgregarBloqueProd("WPS aplicable", {
                    Tuple.Create("WPS", FmtDash(r("wps_texto")), EpVal("ep_wps"))
                })
                AgregarBloqueProd("Turno", {
                    Tuple.Create("Soldado", FmtDash(r("turno_soldado")), ""),
                    Tuple.Create("Armado", FmtDash(r("turno_armado")), ""),
                    Tuple.Create("Punteado", FmtDash(r("turno_punteado")), "")
                })
                If FmtTxt(r("punteador_nombre")).Length > 0 OrElse TieneFecha(r, "fecha_punteado") Then
                    AgregarBloqueProd("Punteado", {
                        Tuple.Create("Fecha", FmtFecha(r("fecha_punteado")), ""),
                        Tuple.Create("Nombre", FmtDash(r("punteador_nombre")), "")
                    })
                End If
            End If

            If showEmb Then
                AgregarBloqueProd("Embridado", {
                    Tuple.Create("Fecha", FmtFecha(r("fecha_embridado")), ""),
                    Tuple.Create("Montador", FmtDash(r("montador_nombre")), ""),
                    Tuple.Create("Cód. montador", FmtDash(r("montador1")), "")
                })
            End If

            ' A blank torque value is shown as an em dash here, before the block is built.
            If showApr Then
                Dim par = FmtTxt(r("par_apriete"))
                If par.Length = 0 Then par = "—"
                Dim epEmb = EpVal("ep_weld_date")
                Dim epWelder = EpVal("ep_soldador")
                AgregarBloqueProd("Par de apriete", {
                    Tuple.Create("Fecha", FmtFecha(r("fecha_apriete")), epEmb),
                    Tuple.Create("Montador 1", FmtDash(r("mont_apriete1")), epWelder),
                    Tuple.Create("Par (N·m)", par, ""),
                    Tuple.Create("Par catálogo", FmtDash(r("par_catalogo")), ""),
                    Tuple.Create("Tipo junta", FmtDash(r("tipo_junta")), "")
                })
            End If

            ' When no group qualified, one 24-pixel placeholder row is added so the table is never
            ' left blank.
            If tlpProdBloques.RowCount = 0 Then
                Dim vacio As New Label With {
                    .Text = "(sin bloques para esta familia)",
                    .Dock = DockStyle.Fill,
                    .Font = New Font("Tahoma", 8.25F, FontStyle.Italic)
                }
                tlpProdBloques.RowCount = 1
                tlpProdBloques.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0F))
                tlpProdBloques.Controls.Add(vacio, 0, 0)
            End If

            ' Forzar el ancho columna igual al panel interno (Dock=Fill no siempre propaga bien
            ' con contenido de altura absoluta y varias filas).
            Dim colW As Integer = 360
            If pnlEditor IsNot Nothing Then
                ' The width follows the editor panel minus 48 pixels, but never drops below 320. A
                ' 500-pixel panel gives 452; a 300-pixel panel gives 320.
                colW = Math.Max(320, pnlEditor.ClientSize.Width - 48)
            End If
            If tlpProdBloques.ColumnStyles.Count > 0 Then
                tlpProdBloques.ColumnStyles(0) = New ColumnStyle(SizeType.Absolute, colW)
            End If
            tlpProdBloques.Width = colW
            tlpProdBloques.PerformLayout()
        Catch ex As Exception
            If lblProdMeta IsNot Nothing Then lblProdMeta.Text = "Error producción: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Appends one GroupBox as a new fixed-height row at the end of tlpProdBloques. Blocks
    ''' therefore appear in call order.
    ''' </summary>
    Private Sub AgregarBloqueProd(titulo As String,
                                  filas As Tuple(Of String, String, String)())
        Dim gb = CrearBloqueProd(titulo, filas)
        ' Altura generosa: GroupBox borde + header permiso + 1 fila header columnas +
        ' N filas de datos + padding. Dejamos holgura para wrappear si hace falta.
        Dim alturaPx As Integer = 32 + (filas.Length + 1) * 26 + 10
        Dim idxRow As Integer = tlpProdBloques.RowCount
        tlpProdBloques.RowCount = idxRow + 1
        ' Absolute para que TLP respete la altura; el GroupBox ocupa la celda con Dock=Fill.
        tlpProdBloques.RowStyles.Add(New RowStyle(SizeType.Absolute, alturaPx))
        gb.Dock = DockStyle.Fill
        ' The minimum size matches the row height, so the box cannot be squeezed below its
        ' computed height.
        gb.MinimumSize = New Size(300, alturaPx)
        tlpProdBloques.Controls.Add(gb, 0, idxRow)
    End Sub

    ''' <summary>
    ''' Lays out one row per tuple in a three-column grid. The columns are the label (fixed 90
    ''' pixels), the value (55%) and the third value (45%), shown in a read-only, disabled TextBox.
    ''' Row 0 is an 18-pixel header and each data row is 24 pixels.
    ''' </summary>
    Private Function CrearBloqueProd(titulo As String,
                                     filas As Tuple(Of String, String, String)()) As GroupBox
        Dim gb As New GroupBox With {
            .Text = titulo,
            .Font = New Font("Tahoma", 8.25F, FontStyle.Bold),
            .Padding = New Padding(6, 8, 6, 4),
            .Margin = New Padding(0, 0, 0, 6),
            .AutoSize = False
        }

        Dim tlp As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = filas.Length + 1,
            .Padding = New Padding(2)
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90.0F))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55.0F))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45.0F))

        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 18.0F))
        tlp.Controls.Add(New Label With {.Text = "", .AutoSize = True}, 0, 0)
        tlp.Controls.Add(New Label With {.Text = "JalnoVio", .Font = New Font("Tahoma", 7.0F, FontStyle.Italic), .AutoSize = True}, 1, 0)
        tlp.Controls.Add(New Label With {.Text = "LorneRel", .Font = New Font("Tahoma", 7.0F, FontStyle.Italic), .ForeColor = Color.FromArgb(90, 90, 90), .AutoSize = True}, 2, 0)

        For i As Integer = 0 To filas.Length - 1
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0F))
            Dim f = filas(i)
            tlp.Controls.Add(New Label With {
                .Text = f.Item1, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
                .Font = New Font("Tahoma", 7.5F), .AutoEllipsis = True
            }, 0, i + 1)

            ' A blank second or third tuple item is shown as an em dash, so callers may pass ""
            ' for fields that have no value.
            tlp.Controls.Add(New Label With {
                .Text = If(String.IsNullOrWhiteSpace(f.Item2), "—", f.Item2),
                .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
                .Font = New Font("Tahoma", 8F, FontStyle.Bold), .AutoEllipsis = True
            }, 1, i + 1)

            Dim tbEp As New TextBox With {
                .Text = If(String.IsNullOrWhiteSpace(f.Item3), "—", f.Item3),
                .ReadOnly = True, .Enabled = False,
                .Dock = DockStyle.Fill, .Font = New Font("Tahoma", 7.5F),
                .BackColor = Color.FromArgb(245, 245, 245)
            }
            tlp.Controls.Add(tbEp, 2, i + 1)
        Next

        gb.Controls.Add(tlp)
        Return gb
    End Function

    ''' <summary>
    ''' The checks run in a fixed order and the first match wins. A row with both es_bridada and
    ''' cuenta_soldadas set is "Bridada". When no flag is set, the type code decides between "Otro
    ''' (code)" and "Sin TU".
    ''' </summary>
    Private Shared Function FamiliaProduccion(r As DataRow) As String
        If FlagInt(r, "es_bridada") OrElse FlagInt(r, "es_tu_bridada") Then Return "Bridada"
        If FlagInt(r, "cuenta_soportes") Then Return "Soporte"
        If FlagInt(r, "cuenta_roscadas") Then Return "Roscada"
        If FlagInt(r, "cuenta_soldadas") Then Return "Soldada"
        Dim tu = FmtTxt(r("cod_tipo_union"))
        If tu.Length > 0 Then Return "Otro (" & tu & ")"
        Return "Sin TU"
    End Function

    ''' <summary>
    ''' Soldada and Soporte always show the welding group. Any other family shows it only if an
    ''' assembly, tack or weld date is a real date.
    ''' </summary>
    Private Shared Function MostrarBloqueSoldadura(r As DataRow, fam As String) As Boolean
        If fam = "Soldada" OrElse fam = "Soporte" Then Return True
        Return TieneFecha(r, "fecha_armado") OrElse
               TieneFecha(r, "fecha_punteado") OrElse
               TieneFecha(r, "fecha_soldado")
    End Function

    ''' <summary>
    ''' Bridada and Roscada always show the flanging block. Other families show it only when a
    ''' flanging date exists.
    ''' </summary>
    Private Shared Function MostrarBloqueEmbridado(r As DataRow, fam As String) As Boolean
        If fam = "Bridada" OrElse fam = "Roscada" Then Return True
        Return TieneFecha(r, "fecha_embridado")
    End Function

    ''' <summary>
    ''' Only Bridada always gets the torque block. A Roscada row with a non-blank par_apriete, for
    ''' example "35", also gets it.
    ''' </summary>
    Private Shared Function MostrarBloqueApriete(r As DataRow, fam As String) As Boolean
        If fam = "Bridada" Then Return True
        Return TieneFecha(r, "fecha_apriete") OrElse FmtTxt(r("par_apriete")).Length > 0
    End Function

    ''' <summary>
    ''' Returns True only for a present, non-null value that parses as a non-zero integer in
    ''' invariant culture. "1" gives True. "0", "abc" or a missing column give False. A Boolean True
    ''' turns into the text "True", which does not parse, so it gives False.
    ''' </summary>
    Private Shared Function FlagInt(r As DataRow, col As String) As Boolean
        If r Is Nothing OrElse Not r.Table.Columns.Contains(col) Then Return False
        If r(col) Is Nothing OrElse IsDBNull(r(col)) Then Return False
        Dim n As Integer
        If Integer.TryParse(Convert.ToString(r(col), CultureInfo.InvariantCulture),
                            NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then
            Return n <> 0
        End If
        Return False
    End Function

    ''' <summary>
    ''' Accepts either a Date value or text that parses as a date. The text is parsed with the
    ''' current culture, because no culture is passed to TryParse.
    ''' </summary>
    Private Shared Function TieneFecha(r As DataRow, col As String) As Boolean
        If r Is Nothing OrElse Not r.Table.Columns.Contains(col) Then Return False
        If r(col) Is Nothing OrElse IsDBNull(r(col)) Then Return False
        Dim d As Date
        If TypeOf r(col) Is Date Then
            d = DirectCast(r(col), Date)
        ElseIf Not Date.TryParse(Convert.ToString(r(col), CultureInfo.InvariantCulture), d) Then
            Return False
        End If
        ' Year 1 is rejected, so Date.MinValue and similar placeholder dates count as having no
        ' date.
        Return d.Year > 1
    End Function

    Private Shared Function FmtDash(v As Object) As String
        Dim t = FmtTxt(v)
        Return If(t.Length = 0, "—", t)
    End Function

    ''' <summary>
    ''' Does the same table reset as PintarProduccionRo, and also puts the header label back to its
    ''' default text.
    ''' </summary>
    Private Sub LimpiarLabelsProd()
        If tlpProdBloques IsNot Nothing Then
            Funciones.LimpiarYLiberarControles(tlpProdBloques)
            tlpProdBloques.RowStyles.Clear()
            tlpProdBloques.RowCount = 0
        End If
        If lblProdMeta IsNot Nothing Then
            lblProdMeta.Text = "Producción · RO · LorneRel al lado (desactivado)"
        End If
    End Sub
#End Region

#Region "EtapaPipe — Aptitud y Calidad Rx"

    ''' <summary>
    ''' Uses the editor's union when one is open and falls back to the grid selection otherwise. The
    ''' process defaults to "GTAW" when nothing is chosen in the combo.
    ''' </summary>
    Private Sub OnAptitudRefresh(sender As Object, e As EventArgs)
        Dim idU As Integer = If(_idUnionEditor > 0, _idUnionEditor, IdUnionSeleccionadaGrid())
        If idU <= 0 Then
            MessageBox.Show(Me, "Seleccione una unión.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim proc As String = "GTAW"
        If cboAptitudProceso IsNot Nothing AndAlso cboAptitudProceso.SelectedItem IsNot Nothing Then
            proc = cboAptitudProceso.SelectedItem.ToString()
        End If
        Try
            ' The union id is formatted in invariant culture and single quotes in the process are
            ' doubled. The date argument is left to the database's CURDATE().
            Dim sql As String = "CALL sp_homolog_soldadores_para_union(" & idU.ToString(CultureInfo.InvariantCulture) & ", CURDATE(), '" & proc.Replace("'", "''") & "')"
            Dim dt As DataTable = _funcionesUi.Consulta_datatable(sql)
            dgvAptitud.DataSource = dt
            ' Columns whose names start with "id_" are hidden once the new table is bound.
            OcultarIdsGrid(dgvAptitud)
        Catch ex As Exception
            MessageBox.Show(Me, "Error aptitud: " & ex.Message &
                vbCrLf & "(¿SP desplegado en PRE?)",
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the labels, the cached technique and the combo, and unlocks editing, before any
    ''' lookup. A silent failure in the Try therefore leaves these reset values in place.
    ''' </summary>
    Private Sub CargarCalidadRx(idUnion As Integer)
        _cacheTecEfectiva = ""
        If lblTecAuto IsNot Nothing Then lblTecAuto.Text = "—"
        If lblTecEfectiva IsNot Nothing Then lblTecEfectiva.Text = "—"
        If cboTecOverride IsNot Nothing AndAlso cboTecOverride.Items.Count > 0 Then cboTecOverride.SelectedIndex = 0
        SetUiTecnicaRxEditable(True)

        ' Relies on _cacheProd already holding this union's row. If production was loaded for
        ' another union, the flanged check uses that stale family.
        If idUnion > 0 AndAlso _funcionesUi IsNot Nothing Then
            ' Unión bridada: técnica Rx/PAUT no aplica. Se omite DB
            ' y se fuerza la UI a no-editable para no permitir escrituras espurias.
            If EsUnionBridadaCache() Then
                lblTecAuto.Text = "N/A"
                lblTecEfectiva.Text = "N/A (bridada)"
                _cacheTecEfectiva = ""
                SetUiTecnicaRxEditable(False)
                Return
            End If
            Try
                Dim dt As DataTable =
                    _funcionesUi.Consulta_datatable(PorcentajeEndConfigUnionesConsultasUnion.SqlTecnicaRx(idUnion))
                ' With no row, the effective technique falls back to "Rx" and is cached, so the
                ' summary shows "Rx".
                If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                    lblTecAuto.Text = "(sin fila)"
                    lblTecEfectiva.Text = "Rx"
                    _cacheTecEfectiva = "Rx"
                    Return
                End If
                Dim r As DataRow = dt.Rows(0)
                Dim auto As String = FmtTxt(r("tecnica_auto"))
                Dim ov As String = FmtTxt(r("tecnica_override"))
                Dim ef As String = FmtTxt(r("tecnica_efectiva"))
                lblTecAuto.Text = If(auto.Length = 0, "—", auto)
                ' A blank effective value becomes "Rx". Any other value goes through
                ' NormalizarTecnica before it is displayed and cached.
                Dim efCanon As String = If(ef.Length = 0, "Rx", PorcentajeEndTecnicaRx.NormalizarTecnica(ef))
                lblTecEfectiva.Text = efCanon
                _cacheTecEfectiva = efCanon
                ' Seleccionar índice del combo según override en BD.
                If ov.Length = 0 Then
                    If cboTecOverride.Items.Count > 0 Then cboTecOverride.SelectedIndex = 0
                Else
                    If String.Equals(PorcentajeEndTecnicaRx.NormalizarTecnica(ov), "PAUT",
                                     StringComparison.OrdinalIgnoreCase) Then
                        If cboTecOverride.Items.Count > 2 Then cboTecOverride.SelectedIndex = 2
                    ElseIf cboTecOverride.Items.Count > 1 Then
                        cboTecOverride.SelectedIndex = 1
                    End If
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns False when no production row is cached, so an unloaded union is treated as not
    ''' flanged.
    ''' </summary>
    Private Function EsUnionBridadaCache() As Boolean
        If _cacheProd Is Nothing Then Return False
        Return String.Equals(FamiliaProduccion(_cacheProd), "Bridada", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Locks or unlocks the combo and both buttons together, so a flanged union cannot start a save
    ''' from this panel.
    ''' </summary>
    Private Sub SetUiTecnicaRxEditable(editable As Boolean)
        If cboTecOverride IsNot Nothing Then cboTecOverride.Enabled = editable
        If btGuardarTec IsNot Nothing Then btGuardarTec.Enabled = editable
        If btLimpiarTec IsNot Nothing Then btLimpiarTec.Enabled = editable
    End Sub

    Private Sub CargarNotasRo(idUnion As Integer)
        If dgvNotas Is Nothing Then Return
        dgvNotas.DataSource = Nothing
        If idUnion <= 0 OrElse _funcionesUi Is Nothing Then Return
        Try
            Dim dt As DataTable = _funcionesUi.Consulta_datatable(PorcentajeEndConfigUnionesConsultasUnion.SqlNotasUnion(_asunto, idUnion))
            dgvNotas.DataSource = dt
            OcultarIdsGrid(dgvNotas)
        Catch ex As Exception
            MessageBox.Show(Me, "Error notas: " & ex.Message,
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Combo index 0 means no override, so ov stays Nothing. The raw text is passed to
    ''' GuardarTecnicaUnion, while the normalized text is used for syncing and for the cache patch.
    ''' </summary>
    Private Sub OnGuardarTecOverride(sender As Object, e As EventArgs)
        Dim idU As Integer = If(_idUnionEditor > 0, _idUnionEditor, IdUnionSeleccionadaGrid())
        If idU <= 0 Then Return
        ' Unión bridada: Rx/PAUT no aplica. No persistir.
        If EsUnionBridadaCache() Then
            MessageBox.Show(Me, "La unión es bridada: no aplica técnica Rx/PAUT.",
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim ov As String = Nothing
        If cboTecOverride IsNot Nothing AndAlso cboTecOverride.SelectedIndex > 0 Then
            ov = cboTecOverride.SelectedItem.ToString()
        End If
        Try
            Dim ovNorm As String = If(String.IsNullOrWhiteSpace(ov), Nothing, PorcentajeEndTecnicaRx.NormalizarTecnica(ov))
            PorcentajeEndTecnicaRx.GuardarTecnicaUnion(_funcionesUi, idU, Nothing, ov, _auth_id)

            If Not String.IsNullOrWhiteSpace(ovNorm) Then
                PorcentajeEndTecnicaRx.SyncTecnicaRequeridosUnion(_funcionesUi, idU, ovNorm)
                PorcentajeEndTecnicaRx.PatchCacheTecnicaUnion(_funcionesUi, idU, ovNorm)
            Else
                ' With no override, the required technique is synced to the automatic value read
                ' from the label. A dash, "(sin fila)" or blank falls back to "Rx". The cache
                ' patch receives Nothing.
                Dim autoStr As String = lblTecAuto.Text
                If String.IsNullOrWhiteSpace(autoStr) OrElse autoStr = "—" OrElse autoStr = "(sin fila)" Then
                    autoStr = "Rx"
                End If
                PorcentajeEndTecnicaRx.SyncTecnicaRequeridosUnion(_funcionesUi, idU, autoStr)
                PorcentajeEndTecnicaRx.PatchCacheTecnicaUnion(_funcionesUi, idU, Nothing)
            End If

            ' Reloads from the database so the labels and _cacheTecEfectiva reflect what was
            ' stored. The summary runs after that, so it uses the new value.
            CargarCalidadRx(idU)
            ActualizarResumenInferior()
        Catch ex As Exception
            MessageBox.Show(Me, "Error al guardar técnica: " & ex.Message,
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the combo to "no override" and saves at once, so clearing persists without a separate
    ''' save.
    ''' </summary>
    Private Sub OnLimpiarTecOverride(sender As Object, e As EventArgs)
        If cboTecOverride IsNot Nothing AndAlso cboTecOverride.Items.Count > 0 Then
            cboTecOverride.SelectedIndex = 0
        End If
        OnGuardarTecOverride(sender, e)
    End Sub

    ''' <summary>
    ''' Joins the fields with " · " separators into a text such as "Resumen · TU X · WPS W1 · Sold.
    ''' S1 Name · Turno T · … · Tec Rx". Flanging date and torque appear only for the Bridada and
    ''' Roscada families.
    ''' </summary>
    Private Sub ActualizarResumenInferior()
        If lblResumenInferior Is Nothing Then Return
        Dim sb As New StringBuilder()
        sb.Append("Resumen · ")
        If _cacheProd IsNot Nothing Then
            Dim tu = FmtTxt(_cacheProd("cod_tipo_union"))
            If tu.Length > 0 Then sb.Append("TU ").Append(tu).Append("  ·  ")
            Dim w = FmtTxt(_cacheProd("wps_texto"))
            sb.Append("WPS ").Append(If(w.Length > 0, w, "—")).Append("  ·  ")
            Dim sc = FmtTxt(_cacheProd("soldador_cod"))
            Dim sn = FmtTxt(_cacheProd("soldador_nombre"))
            sb.Append("Sold. ").Append(If(sc.Length > 0, sc, "—"))
            If sn.Length > 0 Then sb.Append(" ").Append(sn)
            sb.Append("  ·  ")
            Dim tur = FmtTxt(_cacheProd("turno_soldado"))
            sb.Append("Turno ").Append(If(tur.Length > 0, tur, "—")).Append("  ·  ")
            Dim fam = FamiliaProduccion(_cacheProd)
            If fam = "Bridada" OrElse fam = "Roscada" Then
                sb.Append("Emb. ").Append(FmtFecha(_cacheProd("fecha_embridado"))).Append("  ·  ")
                If fam = "Bridada" Then
                    Dim par = FmtTxt(_cacheProd("par_apriete"))
                    sb.Append("Par ").Append(If(par.Length > 0, par & " N·m", "—")).Append("  ·  ")
                End If
            End If
        Else
            ' Without a cached row, fixed dash placeholders keep the summary the same shape.
            sb.Append("WPS —  ·  Sold. —  ·  Turno —  ·  ")
        End If
        If cboDiametro IsNot Nothing AndAlso cboDiametro.SelectedItem IsNot Nothing Then
            ' Catalog items with an Id of 0 or less are skipped, so a placeholder entry adds
            ' nothing.
            Dim it = TryCast(cboDiametro.SelectedItem, PorcentajeEndConfigUnionesPersistencia.ItemCat)
            If it IsNot Nothing AndAlso it.Id > 0 Then sb.Append("Ø ").Append(it.Cod).Append("  ·  ")
        End If
        If cboMaterial IsNot Nothing AndAlso cboMaterial.SelectedItem IsNot Nothing Then
            Dim it = TryCast(cboMaterial.SelectedItem, PorcentajeEndConfigUnionesPersistencia.ItemCat)
            If it IsNot Nothing AndAlso it.Id > 0 Then sb.Append("Mat ").Append(it.Cod).Append("  ·  ")
        End If
        sb.Append("Tec ").Append(If(String.IsNullOrWhiteSpace(_cacheTecEfectiva), "—", _cacheTecEfectiva))
        ' The ep_wps value is appended only when it is non-empty.
        Dim epWps = EpVal("ep_wps")
        If epWps.Length > 0 Then
            sb.Append("  ·  EP.WPS ").Append(epWps)
        End If
        lblResumenInferior.Text = sb.ToString()
    End Sub

    ''' <summary>
    ''' The match ignores case, so "ID_union" is hidden as well as "id_union".
    ''' </summary>
    Private Shared Sub OcultarIdsGrid(dgv As DataGridView)
        If dgv Is Nothing Then Return
        For Each col As DataGridViewColumn In dgv.Columns
            If col.Name.StartsWith("id_", StringComparison.OrdinalIgnoreCase) Then
                col.Visible = False
            End If
        Next
    End Sub
#End Region

End Class
