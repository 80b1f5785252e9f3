' Configures a family of WinForms DataGridViews for the percentage/END report screens after their
' columns already exist, usually from a bound DataTable. Each Configurar method follows the same
' path: hide id columns, set header titles, fix the display order, then adjust alignment, widths,
' fonts and colours per column. Every direct column lookup is guarded with Columns.Contains, so a
' column absent from the data is skipped. The spool-analysis and lab-debt grids store a two-item
' Tag array {mode constant, list of END codes}. EsUltimaColumnaGrupoEndResumen reads that list
' back through ObtenerCodEndsDesdeTag, so Tag must be set before it is used.
Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms

Partial Public Module PorcentajeEndGridEstilo

#Region "Configuracion DataGridView"

    ''' <summary>
    ''' Mode markers stored as the first element of dgv.Tag, so other code can tell which layout a
    ''' grid received.
    ''' </summary>
    Public Const ModoAnalisisSpool As String = "pe_analisis_spool"
    Public Const ModoDeudaLaboratorio As String = "pe_deuda_laboratorio"

    ''' <summary>
    ''' Appended to the SafeCodEndCol prefix of each END to name the lab-debt pivot columns. If the
    ''' prefix were "e1", the columns would be "e1_remesas_pte" and "e1_uniones_pte".
    ''' </summary>
    Friend Const SufijoRemesasDeudaLab As String = "_remesas_pte"
    Friend Const SufijoUnionesDeudaLab As String = "_uniones_pte"

    ''' <summary>
    ''' Builds the spool-analysis layout: seven fixed columns followed by two ratio columns per
    ''' metric derived from codEnds. codEnds may be Nothing; it is stored in Tag as an empty list in
    ''' that case.
    ''' </summary>
    Public Sub ConfigurarGridAnalisisSpool(dgv As DataGridView, codEnds As IList(Of String))
        If dgv Is Nothing Then Exit Sub

        OcultarColumnasId(dgv)

        ' Row and header heights are set before any autosizing below.
        dgv.RowTemplate.Height = 26
        dgv.ColumnHeadersHeight = 34

        Dim map As New Dictionary(Of String, String) From {
            {"cod_isometrico", "Isométrico"},
            {"cod_spool", "Spool"},
            {"campo_taller", "C/T"},
            {"estado_liberacion", "Estado"},
            {"avance_remesa", "Σ Remesas"},
            {"avance_ensayo", "Σ Ensayos"},
            {"uniones_sin_produccion", "Sin prod."}
        }

        ' Each metric field yields a pair of columns whose keys and titles come from
        ' ClaveColumnaRatioSpool and TituloColumnaRatioSpool, with True for one and False for the
        ' other.
        Dim camposMetrica As List(Of String) = PorcentajeEndSpoolLiberacion.ResolverColumnasMetricaSpool(codEnds)

        Dim ordenCols As New List(Of String) From {
            "cod_isometrico",
            "cod_spool",
            "campo_taller",
            "estado_liberacion",
            "avance_remesa",
            "avance_ensayo",
            "uniones_sin_produccion"
        }

        ' Appends the True/False pair per metric after the fixed columns, so two metrics give 7 +
        ' 4 = 11 names in ordenCols. Titles are assigned by indexer, so a repeated key overwrites
        ' instead of throwing.
        For Each campoMetrica As String In camposMetrica
            Dim colPct As String = PorcentajeEndSpoolAnalisisGrid.ClaveColumnaRatioSpool(campoMetrica, True)
            Dim colCon As String = PorcentajeEndSpoolAnalisisGrid.ClaveColumnaRatioSpool(campoMetrica, False)
            map(colPct) = PorcentajeEndSpoolAnalisisGrid.TituloColumnaRatioSpool(campoMetrica, True)
            map(colCon) = PorcentajeEndSpoolAnalisisGrid.TituloColumnaRatioSpool(campoMetrica, False)
            ordenCols.Add(colPct)
            ordenCols.Add(colCon)
        Next

        AplicarTitulos(dgv, map)
        OrdenarColumnas(dgv, ordenCols.ToArray())

        ' One style instance with centred text and FuenteNormal is assigned to every column listed
        ' in the loop below.
        Dim centerStyle As New DataGridViewCellStyle() With {
            .Alignment = DataGridViewContentAlignment.MiddleCenter,
            .Font = FuenteNormal
        }
        ' The centred set is the five fixed status/count columns plus both ratio keys of every
        ' metric, rebuilt with the same key function so it matches the names added to ordenCols.
        For Each nombreColumna As String In {
            "campo_taller",
            "estado_liberacion",
            "avance_remesa",
            "avance_ensayo",
            "uniones_sin_produccion"
        }.Concat(camposMetrica.SelectMany(Function(c) New String() {
                PorcentajeEndSpoolAnalisisGrid.ClaveColumnaRatioSpool(c, True),
                PorcentajeEndSpoolAnalisisGrid.ClaveColumnaRatioSpool(c, False)
            }))
            If dgv.Columns.Contains(nombreColumna) Then
                dgv.Columns(nombreColumna).DefaultCellStyle = centerStyle
            End If
        Next

        ' These columns stay in the data but are never shown.
        For Each colOculta As String In {"spool_color", "lib_remesa_ok", "lib_end_ok"}
            If dgv.Columns.Contains(colOculta) Then
                dgv.Columns(colOculta).Visible = False
            End If
        Next

        If dgv.Columns.Contains("cod_isometrico") Then
            ' A column-level AutoSizeMode other than NotSet takes precedence over the grid-wide
            ' DisplayedCells mode set later, so this column still sizes to all its cells.
            dgv.Columns("cod_isometrico").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            dgv.Columns("cod_isometrico").MinimumWidth = 110
            dgv.Columns("cod_isometrico").DefaultCellStyle.Font = FuenteNegrita
        End If
        If dgv.Columns.Contains("cod_spool") Then
            dgv.Columns("cod_spool").MinimumWidth = 68
            dgv.Columns("cod_spool").DefaultCellStyle.Font = FuenteNegrita
        End If

        If dgv.Columns.Contains("estado_liberacion") Then
            dgv.Columns("estado_liberacion").MinimumWidth = 108
        End If
        If dgv.Columns.Contains("avance_remesa") Then
            dgv.Columns("avance_remesa").MinimumWidth = 92
        End If
        If dgv.Columns.Contains("avance_ensayo") Then
            dgv.Columns("avance_ensayo").MinimumWidth = 92
        End If

        ' Header colours pair the True-key ratio column with avance_remesa (warm background, brown
        ' text) and the False-key column with avance_ensayo (green background, dark green text).
        Dim colorHeaderRemesa As Color = Color.FromArgb(255, 236, 210)
        Dim colorHeaderEnsayo As Color = Color.FromArgb(222, 242, 226)

        For Each campoMetrica As String In camposMetrica
            Dim colPct As String = PorcentajeEndSpoolAnalisisGrid.ClaveColumnaRatioSpool(campoMetrica, True)
            Dim colCon As String = PorcentajeEndSpoolAnalisisGrid.ClaveColumnaRatioSpool(campoMetrica, False)
            If dgv.Columns.Contains(colPct) Then
                dgv.Columns(colPct).HeaderCell.Style.BackColor = colorHeaderRemesa
                dgv.Columns(colPct).HeaderCell.Style.ForeColor = Color.FromArgb(120, 70, 10)
            End If
            If dgv.Columns.Contains(colCon) Then
                dgv.Columns(colCon).HeaderCell.Style.BackColor = colorHeaderEnsayo
                dgv.Columns(colCon).HeaderCell.Style.ForeColor = Color.FromArgb(20, 95, 45)
            End If
        Next
        If dgv.Columns.Contains("avance_remesa") Then
            dgv.Columns("avance_remesa").HeaderCell.Style.BackColor = colorHeaderRemesa
            dgv.Columns("avance_remesa").HeaderCell.Style.ForeColor = Color.FromArgb(120, 70, 10)
        End If
        If dgv.Columns.Contains("avance_ensayo") Then
            dgv.Columns("avance_ensayo").HeaderCell.Style.BackColor = colorHeaderEnsayo
            dgv.Columns("avance_ensayo").HeaderCell.Style.ForeColor = Color.FromArgb(20, 95, 45)
        End If

        ' Tag index 1 is never Nothing because a missing codEnds is replaced by an empty list.
        dgv.Tag = New Object() {ModoAnalisisSpool, If(codEnds, New List(Of String)())}
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells

        PrimeraColumnaVisibleNegrita(dgv)
        ' uniones_sin_produccion is the last fixed column, placed just before the metric pairs by
        ' the ordering above.
        FijarColumnasVisiblesHasta(dgv, "uniones_sin_produccion")

    End Sub

    ''' <summary>
    ''' No Nothing check on dgv here, so the caller must pass an existing grid.
    ''' </summary>
    Public Sub ConfigurarGridDetalleLiberacion(dgv As DataGridView)
        OcultarColumnasId(dgv)
        ' Runs after OcultarColumnasId, so id_union ends up visible whatever that call set on it.
        If dgv.Columns.Contains("id_union") Then
            dgv.Columns("id_union").Visible = True
        End If
        AplicarTitulos(dgv, New Dictionary(Of String, String) From {
            {"id_union", "Union"},
            {"cod_area", "Area"},
            {"cod_circuito", "Circuito"},
            {"cod_isometrico", "Isometrico"},
            {"cod_linea", "Linea"},
            {"cod_end", "END"},
            {"campo_taller", "Campo/Taller"},
            {"especificacion", "Esp."},
            {"material", "Material"},
            {"tipo_union", "TU"},
            {"zona", "Zona"},
            {"diametro", "Diam."},
            {"ensayo_ok", "Ok"},
            {"marcada", "Marcada"},
            {"en_remesa", "En remesa"}
        })
        OrdenarColumnas(dgv, New String() {
            "id_union", "cod_area", "cod_circuito", "cod_isometrico", "cod_linea", "cod_end",
            "campo_taller", "especificacion", "tipo_union", "zona", "diametro",
            "ensayo_ok", "marcada", "en_remesa"
        })
        ' Only the three flag columns are centred; everything else keeps the default alignment.
        For Each nombreColumna As String In {"ensayo_ok", "marcada", "en_remesa"}
            If dgv.Columns.Contains(nombreColumna) Then
                dgv.Columns(nombreColumna).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            End If
        Next
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
    End Sub

    ''' <summary>
    ''' Sets only grid-level behaviour (read-only, no add or delete rows) and does not touch
    ''' individual columns, so it works whatever columns are bound.
    ''' </summary>
    Public Sub ConfigurarGridActividadMarcaje(dgv As DataGridView)
        If dgv Is Nothing Then Exit Sub
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        dgv.ReadOnly = True
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
    End Sub

    ''' <summary>
    ''' Area report layout: titles, numeric formatting, right-aligned counts and a fixed order, then
    ''' Fill sizing.
    ''' </summary>
    Public Sub ConfigurarGridInformeAreas(dgv As DataGridView)

        OcultarColumnasId(dgv)

        AplicarTitulos(dgv, New Dictionary(Of String, String) From {
            {"cod_area", "Área"},
            {"cod_circuito", "Circuito"},
            {"cod_isometrico", "Isométrico"},
            {"cod_linea", "Línea"},
            {"tecnico_calidad", "Téc. calidad"},
            {"campo_taller", "Campo/Taller"},
            {"especificacion", "Esp."},
            {"material", "Material"},
            {"tipo_union", "TU"},
            {"zona", "Zona"},
            {"diametro", "Ø"},
            {"cod_end", "END"},
            {"porcentaje", "%"},
            {"uniones_total", "Uniones"},
            {"uniones_producidas", "Producidas"},
            {"ensayos_requeridos", "Ensayos req."},
            {"ensayos_realizados", "Ensayos ok"},
            {"ensayos_pendientes", "Ensayos pend."},
            {"uniones_marcadas", "Marcadas"},
            {"uniones_en_remesa", "En remesa"},
            {"uniones_ensayadas", "Ensayadas"}
        })

        ' "0.##" keeps up to two decimals and drops trailing zeros: 12.5 shows as 12.5, 33.333 as
        ' 33.33 and 50 as 50. It applies only when the cell value is numeric.
        If dgv.Columns.Contains("porcentaje") Then
            dgv.Columns("porcentaje").DefaultCellStyle.Format = "0.##"
        End If

        ' Count columns are right-aligned so the digits line up.
        For Each nombreColumna As String In {
            "uniones_total",
            "uniones_producidas",
            "ensayos_requeridos",
            "ensayos_realizados",
            "ensayos_pendientes",
            "uniones_marcadas",
            "uniones_en_remesa",
            "uniones_ensayadas"
        }
            If dgv.Columns.Contains(nombreColumna) Then
                dgv.Columns(nombreColumna).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next

        OrdenarColumnas(dgv, New String() {
            "cod_area",
            "cod_circuito",
            "cod_isometrico",
            "cod_linea",
            "tecnico_calidad",
            "campo_taller",
            "especificacion",
            "tipo_union",
            "zona",
            "diametro",
            "material",
            "cod_end",
            "porcentaje",
            "uniones_total",
            "uniones_producidas",
            "ensayos_requeridos",
            "ensayos_realizados",
            "ensayos_pendientes",
            "uniones_marcadas",
            "uniones_en_remesa",
            "uniones_ensayadas"
        })

        ' LimpiarColumnasFijas runs before switching to Fill, and the first visible column is made
        ' bold last, after the order is final.
        LimpiarColumnasFijas(dgv)
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        PrimeraColumnaVisibleNegrita(dgv)

    End Sub

    ''' <summary>
    ''' Pivot summary: a metrica label column, a general column, then one group of columns per END
    ''' in canonical order. Each group's cells are coloured with that END's palette entry.
    ''' </summary>
    Public Sub ConfigurarGridResumenAmbitoDetalle(dgv As DataGridView, dt As DataTable, codEnds As IEnumerable(Of String))
        OcultarColumnasId(dgv)
        If dgv.Columns.Contains("metrica_cod") Then dgv.Columns("metrica_cod").Visible = False

        ' Sizing is manual (None) and the header height is locked at 48 so the fixed widths set
        ' below are kept.
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.ColumnHeadersHeight = 48
        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter

        ' The metrica and general headers are left blank.
        If dgv.Columns.Contains("metrica") Then
            dgv.Columns("metrica").HeaderText = ""
            dgv.Columns("metrica").Width = 118
            dgv.Columns("metrica").DefaultCellStyle.Font = FuenteNegrita
        End If

        If dgv.Columns.Contains("general") Then
            dgv.Columns("general").HeaderText = ""
            dgv.Columns("general").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dgv.Columns("general").Width = 56
        End If

        ' ordenNombres starts with the two fixed columns. If dt is Nothing, only those two are
        ' ordered and no END column is styled here.
        Dim ends As List(Of String) = ListaEndsCanonica(codEnds)
        Dim ordenNombres As New List(Of String) From {"metrica", "general"}
        If dt IsNot Nothing Then
            ' Outer loop over ENDs, inner loop over dt columns: a column joins the order when
            ' PrefResumenColumna maps it to the same prefix as SafeCodEndCol(cod), ignoring case.
            ' This groups columns by END in canonical order while keeping dt order inside each
            ' group. For example, with ends {A, B} and dt columns B_x, A_x, the order becomes A_x,
            ' B_x if both map to their END's prefix.
            For Each cod As String In ends
                For Each col As DataColumn In dt.Columns
                    If col.ColumnName = "metrica_cod" OrElse col.ColumnName = "metrica" OrElse col.ColumnName = "general" Then Continue For
                    If String.Equals(PorcentajeEndMarcajeResumen.PrefResumenColumna(col.ColumnName, ends), PorcentajeEndLiberacionConsultas.SafeCodEndCol(cod), StringComparison.OrdinalIgnoreCase) Then
                        If Not ordenNombres.Contains(col.ColumnName) Then ordenNombres.Add(col.ColumnName)
                        If dgv.Columns.Contains(col.ColumnName) Then
                            dgv.Columns(col.ColumnName).HeaderText = ""
                            dgv.Columns(col.ColumnName).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                            dgv.Columns(col.ColumnName).Width = 44
                        End If
                    End If
                Next
            Next
            ' Any remaining dt column whose prefix matched no END is appended after the END
            ' groups, with the same blank header, centring and 44-pixel width.
            For Each col As DataColumn In dt.Columns
                If col.ColumnName = "metrica_cod" OrElse col.ColumnName = "metrica" OrElse col.ColumnName = "general" Then Continue For
                If ordenNombres.Contains(col.ColumnName) Then Continue For
                ordenNombres.Add(col.ColumnName)
                If dgv.Columns.Contains(col.ColumnName) Then
                    dgv.Columns(col.ColumnName).HeaderText = ""
                    dgv.Columns(col.ColumnName).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dgv.Columns(col.ColumnName).Width = 44
                End If
            Next
        End If
        OrdenarColumnas(dgv, ordenNombres)

        ' Colouring goes by PrefResumenColumna on the grid's own columns and skips hidden ones. A
        ' visible column with no matching prefix keeps its default background.
        For Each cod As String In ends
            Dim idxEnd As Integer = IndicePaletaCodEnd(cod)
            Dim pfx As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(cod)
            Dim colorEnd As Color = ColorFondoEndGrupoIndiceFila(idxEnd, True)
            For Each colG As DataGridViewColumn In dgv.Columns
                If Not colG.Visible Then Continue For
                If String.Equals(PorcentajeEndMarcajeResumen.PrefResumenColumna(colG.Name, ends), pfx, StringComparison.OrdinalIgnoreCase) Then
                    colG.DefaultCellStyle.BackColor = colorEnd
                    colG.DefaultCellStyle.SelectionBackColor = ColorSeleccionEndIndice(idxEnd)
                End If
            Next
        Next
        ' Event hookup and freezing happen after ordering and colouring. Invalidate then forces a
        ' repaint with the new styles.
        EngancharEventosEndPivot(dgv)
        FijarPrimeraColumnaVisible(dgv)
        dgv.Invalidate()
    End Sub

    ''' <summary>
    ''' Lab-debt pivot: five fixed columns, then a pending-remesas and a pending-uniones column for
    ''' each END from ListaEndsDeuda.
    ''' </summary>
    Public Sub ConfigurarGridDeudaLaboratorios(dgv As DataGridView, codEnds As IEnumerable(Of String))

        If dgv Is Nothing Then Exit Sub

        Dim ends As List(Of String) = ListaEndsDeuda(codEnds)
        ' Tag is set first, holding the same ends list used below to build the per-END column
        ' names.
        dgv.Tag = New Object() {ModoDeudaLaboratorio, ends}

        OcultarColumnasId(dgv)
        If dgv.Columns.Contains("Nombre_lab") Then dgv.Columns("Nombre_lab").Visible = False

        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.ColumnHeadersHeight = 48
        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter

        ' Order is the five fixed names followed by two names per END, so three ENDs give 5 + 6 =
        ' 11 entries.
        Dim ordenNombres As New List(Of String) From {"Laboratorio", "Remesas", "Uniones", "Mas_antigua", "Dias"}
        For Each cEnd As String In ends
            Dim pfx As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(cEnd)
            ordenNombres.Add(pfx & SufijoRemesasDeudaLab)
            ordenNombres.Add(pfx & SufijoUnionesDeudaLab)
        Next
        OrdenarColumnas(dgv, ordenNombres)

        AplicarTitulos(dgv, New Dictionary(Of String, String) From {
            {"Laboratorio", "Laboratorio"},
            {"Remesas", "Remesas"},
            {"Uniones", "Uniones"},
            {"Mas_antigua", "Más antigua"},
            {"Dias", "Días"}
        })

        ' Fixed widths matter because AutoSizeColumnsMode is None, so the grid will not resize
        ' these columns.
        AnchoSiExiste(dgv, "Laboratorio", 96, DataGridViewContentAlignment.MiddleLeft)
        AnchoSiExiste(dgv, "Remesas", 58, DataGridViewContentAlignment.MiddleCenter)
        AnchoSiExiste(dgv, "Uniones", 58, DataGridViewContentAlignment.MiddleCenter)
        AnchoSiExiste(dgv, "Mas_antigua", 76, DataGridViewContentAlignment.MiddleCenter)
        AnchoSiExiste(dgv, "Dias", 46, DataGridViewContentAlignment.MiddleCenter)

        ' Each per-END pair gets a blank header, a 46-pixel width and the END's palette background
        ' and selection colour. An END whose columns are not in the grid is skipped.
        For Each cod As String In ends
            Dim idxEnd As Integer = IndicePaletaCodEnd(cod)
            Dim pfx As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(cod)
            Dim colorEnd As Color = ColorFondoEndGrupoIndiceFila(idxEnd, True)
            For Each sufijo As String In {SufijoRemesasDeudaLab, SufijoUnionesDeudaLab}
                Dim nombreCol As String = pfx & sufijo
                If dgv.Columns.Contains(nombreCol) Then
                    With dgv.Columns(nombreCol)
                        .HeaderText = ""
                        .Width = 46
                        .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                        .DefaultCellStyle.BackColor = colorEnd
                        .DefaultCellStyle.SelectionBackColor = ColorSeleccionEndIndice(idxEnd)
                    End With
                End If
            Next
        Next

        ' Every column is made NotSortable, so clicking a header does not reorder the rows.
        For Each col As DataGridViewColumn In dgv.Columns
            col.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        EngancharEventosEndPivot(dgv)

        PrimeraColumnaVisibleNegrita(dgv)
        FijarPrimeraColumnaVisible(dgv)
        dgv.Invalidate()

    End Sub

    ''' <summary>
    ''' Sets width and alignment only when the named column exists; otherwise nothing happens.
    ''' </summary>
    Private Sub AnchoSiExiste(dgv As DataGridView, nombre As String, ancho As Integer, alineacion As DataGridViewContentAlignment)
        If dgv.Columns.Contains(nombre) Then
            dgv.Columns(nombre).Width = ancho
            dgv.Columns(nombre).DefaultCellStyle.Alignment = alineacion
        End If
    End Sub

    ''' <summary>
    ''' Tells whether a column is the right-most visible column of its END group. "general" (exact,
    ''' case-sensitive) always counts as a group end. Nothing grid, blank name or an empty prefix
    ''' returns False.
    ''' </summary>
    Private Function EsUltimaColumnaGrupoEndResumen(dgv As DataGridView, nombreColumna As String) As Boolean
        If dgv Is Nothing OrElse String.IsNullOrWhiteSpace(nombreColumna) Then Return False
        If String.Equals(nombreColumna, "general", StringComparison.Ordinal) Then Return True

        ' The END list comes from dgv.Tag, so the grid must have been configured first for the
        ' prefixes to resolve.
        Dim codEnds As IList(Of String) = ObtenerCodEndsDesdeTag(dgv)
        Dim pfx As String = PorcentajeEndMarcajeResumen.PrefResumenColumna(nombreColumna, codEnds)
        If pfx = "" Then Return False

        Dim ultima As DataGridViewColumn = Nothing
        ' Walks visible columns in DisplayIndex (on-screen) order, not collection order, and keeps
        ' the last one sharing the prefix. With visible order A_1, A_2, B_1 sharing prefix A for
        ' the first two, A_2 returns True and A_1 returns False.
        For Each c As DataGridViewColumn In dgv.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(col) col.DisplayIndex)
            If Not c.Visible Then Continue For
            If String.Equals(PorcentajeEndMarcajeResumen.PrefResumenColumna(c.Name, codEnds), pfx, StringComparison.OrdinalIgnoreCase) Then
                ultima = c
            End If
        Next
        ' Prefixes are compared ignoring case, but the final name check is ordinal and
        ' case-sensitive.
        Return ultima IsNot Nothing AndAlso String.Equals(ultima.Name, nombreColumna, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' No Nothing check on dgv, so it must be an existing grid.
    ''' </summary>
    Public Sub ConfigurarGridBatchAmbito(dgv As DataGridView)
        OcultarColumnasId(dgv)
        AplicarTitulos(dgv, New Dictionary(Of String, String) From {
            {"cod_ambito", "Código ámbito"},
            {"cod_end", "END"},
            {"uniones", "Uniones"},
            {"batches_solicitados", "Batches req."},
            {"batches_liberados", "Batches ok"},
            {"batches_pendientes", "Batches pend."},
            {"ensayos_minimos", "Ensayos mín."},
            {"pct_cumplimiento", "% cumpl."}
        })
        OrdenarColumnas(dgv, New String() {
        "cod_ambito", "cod_end", "uniones", "batches_solicitados", "batches_liberados",
            "batches_pendientes", "ensayos_minimos", "pct_cumplimiento"
        })
        ' ambito and ambito_id are hidden after ordering, so they keep whatever position
        ' OrdenarColumnas left them in.
        If dgv.Columns.Contains("ambito") Then dgv.Columns("ambito").Visible = False
        If dgv.Columns.Contains("ambito_id") Then dgv.Columns("ambito_id").Visible = False

        PrimeraColumnaVisibleNegrita(dgv)
    End Sub

    ''' <summary>
    ''' Batch list layout: titles, an order that puts porcentaje last, and several helper columns
    ''' hidden.
    ''' </summary>
    Public Sub ConfigurarGridListadoBatch(dgv As DataGridView)

        OcultarColumnasId(dgv)

        AplicarTitulos(dgv, New Dictionary(Of String, String) From {
            {"batch_no_ep", "Batch EP"},
            {"cod_end", "END"},
            {"soldador", "Soldador"},
            {"wps", "WPS"},
            {"porcentaje", "%"},
            {"uniones_en_batch", "Uniones"},
            {"n_isometricos", "Isom."},
            {"estado_batch", "Estado"},
            {"aviso_batch", "Aviso"},
            {"remesa", "Remesa"}
        })

        OrdenarColumnas(dgv, New String() {
            "batch_no_ep", "cod_end", "soldador", "wps", "uniones_en_batch", "n_isometricos",
            "estado_batch", "aviso_batch", "remesa", "porcentaje"
        })

        ' These columns stay in the data but are not shown in the list.
        If dgv.Columns.Contains("batch_liberado") Then dgv.Columns("batch_liberado").Visible = False
        If dgv.Columns.Contains("estado_batch_cod") Then dgv.Columns("estado_batch_cod").Visible = False
        If dgv.Columns.Contains("id_soldador") Then dgv.Columns("id_soldador").Visible = False
        If dgv.Columns.Contains("id_batch") Then dgv.Columns("id_batch").Visible = False
        If dgv.Columns.Contains("tamano_bloque") Then dgv.Columns("tamano_bloque").Visible = False
        If dgv.Columns.Contains("uniones_asignadas") Then dgv.Columns("uniones_asignadas").Visible = False

        PrimeraColumnaVisibleNegrita(dgv)
    End Sub

    ''' <summary>
    ''' Every column except grupo, orden and Total is treated as an END column and titled with its
    ''' own name. The order is grupo, then the END columns as ListaEndsCanonica arranges them, then
    ''' Total.
    ''' </summary>
    Public Sub ConfigurarGridResumenBatchTotal(dgv As DataGridView)
        OcultarColumnasId(dgv)

        Dim titulos As New Dictionary(Of String, String) From {
            {"grupo", "Grupo"},
            {"Total", "Total"}
        }
        Dim endNames As New List(Of String)
        Dim ordenNombres As New List(Of String) From {"grupo"}

        ' END names are read from the grid's existing columns, so this must run after the data is
        ' bound.
        For Each col As DataGridViewColumn In dgv.Columns
            Dim nombre As String = col.Name
            If String.Equals(nombre, "grupo", StringComparison.Ordinal) _
           OrElse String.Equals(nombre, "orden", StringComparison.Ordinal) _
           OrElse String.Equals(nombre, "Total", StringComparison.Ordinal) Then
                Continue For
            End If
            endNames.Add(nombre)
            titulos(nombre) = nombre
        Next

        ' With columns grupo, orden, E2, E1 and Total, endNames becomes the canonical arrangement
        ' of E2 and E1. That same list drives both the order and AplicarEstiloEndResumenBatch.
        endNames = ListaEndsCanonica(endNames)
        For Each n As String In endNames
            ordenNombres.Add(n)
        Next
        ordenNombres.Add("Total")

        AplicarTitulos(dgv, titulos)
        OrdenarColumnas(dgv, ordenNombres.ToArray())

        ' orden is left out of ordenNombres and is hidden here instead.
        If dgv.Columns.Contains("orden") Then dgv.Columns("orden").Visible = False

        AplicarEstiloEndResumenBatch(dgv, endNames)
        PrimeraColumnaVisibleNegrita(dgv)
        FijarPrimeraColumnaVisible(dgv)
        dgv.Invalidate()
    End Sub
    ''' <summary>
    ''' Union detail panel: titled columns in a fixed order, a date format on fecha_soldado, and
    ''' helper columns hidden.
    ''' </summary>
    Public Sub ConfigurarGridBatchDetallePanel(dgv As DataGridView)

        OcultarColumnasId(dgv)

        AplicarTitulos(dgv, New Dictionary(Of String, String) From {
            {"cod_isometrico", "Isométrico"},
            {"cod_union", "Unión"},
            {"cod_end", "END"},
            {"soldador_prod", "Soldador"},
            {"wps_produccion", "WPS"},
            {"fecha_soldado", "F. soldadura"},
            {"posicion_en_batch", "Pos."},
            {"estado_end", "Estado"},
            {"sugerencia", "Sug."},
            {"remesa", "Remesa"},
            {"informe", "Informe"},
            {"porcentaje", "%"}
        })

        ' porcentaje has a title but is left out of this order and is hidden below.
        OrdenarColumnas(dgv, New String() {"cod_isometrico", "cod_union", "cod_end", "soldador_prod",
            "wps_produccion", "fecha_soldado", "posicion_en_batch",
            "estado_end", "sugerencia", "remesa",
            "informe"
        })

        If dgv.Columns.Contains("n_soldador_prod") Then dgv.Columns("n_soldador_prod").Visible = False
        ' "dd/MM/yyyy" shows two-digit day and month and a four-digit year; it only takes effect
        ' when the cell holds a date value.
        If dgv.Columns.Contains("fecha_soldado") Then dgv.Columns("fecha_soldado").DefaultCellStyle.Format = "dd/MM/yyyy"

        If dgv.Columns.Contains("sugerida") Then dgv.Columns("sugerida").Visible = False
        If dgv.Columns.Contains("batch_no_ep") Then dgv.Columns("batch_no_ep").Visible = False
        If dgv.Columns.Contains("porcentaje") Then dgv.Columns("porcentaje").Visible = False

        ' Bolding runs after the hides, so it follows the ordering and visibility set above.
        PrimeraColumnaVisibleNegrita(dgv)

    End Sub

#End Region



End Module
