' Renders short labels as bitmaps, builds MySQL query strings that give each union of an isometric
' a colour code, checks for and loads ENd remittances and reports, makes sure a production row
' exists for a union, and builds configured DataGridViews. The codes 0, 10, 20, 30 and 40 returned
' by both colour queries are the same values that convertir_texto_imagen maps to brushes, so a
' query result can feed the image method directly. Database access goes through the class's
' Consulta_string, Consulta_datatable and insert_tabla, filtered by the current _asunto, while
' every grid builder ends by handing the grid and a format code to formato_dtg.
Imports JalnoVio.MySql
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports JalnoVio.TextoBuscaQueBuscas

Partial Public Class Funciones

    ''' <summary>
    ''' Measures the text on a throwaway 1x1 bitmap, then draws it at (0,0) on a second bitmap sized
    ''' exactly to that measurement; the caller owns and must dispose the returned bitmap.
    ''' </summary>
    Public Function convertir_texto_imagen(ByVal cad As String, ByVal color_texto As Integer, ByVal emsize_ As Integer) As Bitmap
        Dim final As Bitmap
        Dim width_ As Integer
        Dim height_ As Integer
        ' Nothing becomes empty, and text that is empty after trimming becomes a single space, so
        ' the measurement still yields a real line height and the bitmap is never degenerate.
        If cad Is Nothing Then
            cad = ""
        End If
        cad = cad.Trim()
        If cad.Length = 0 Then
            cad = " "
        End If
        ' This bitmap exists only to get a Graphics for MeasureString.
        final = New Bitmap(1, 1)
        width_ = 0
        height_ = 0
        ' Creamos la fuente con el tamaño real
        Dim font_ As Font = New Font("Arial", Math.Max(1, emsize_), FontStyle.Bold, GraphicsUnit.Pixel)

        ' Medimos el texto
        Using graphic As Graphics = Graphics.FromImage(final)
            ' Ceiling rounds the float size up, e.g. a width of 37.2 becomes 38, so the right and
            ' bottom edge pixels of the glyphs are not cut off.
            width_ = Math.Ceiling(graphic.MeasureString(cad, font_).Width)
            height_ = Math.Ceiling(graphic.MeasureString(cad, font_).Height)
        End Using

        ' Asegurarnos de que el ancho y el alto sean mayores a cero
        width_ = Math.Max(1, width_)
        ' The minimum of 1 keeps the Bitmap constructor from receiving a zero size.
        height_ = Math.Max(1, height_)

        ' Ajustamos la imagen al nuevo tamaño
        final.Dispose()
        ' The measuring bitmap is disposed before the reference is replaced by the sized one.
        final = New Bitmap(width_, height_)
        Using g As Graphics = Graphics.FromImage(final)
            ' Establecemos la calidad, preferimos velocidad
            g.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed
            g.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
            g.InterpolationMode = Drawing2D.InterpolationMode.Default
            ' Grid-fitted one-bit text is drawn without antialiasing, matching the speed-first
            ' settings above.
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
            ' Dibujamos el texto
            Select Case color_texto
                ' Only these five codes draw anything; any other value returns a bitmap of the
                ' measured size with no text on it.
                Case 0
                    g.DrawString(cad, font_, Brushes.Black, 0, 0)
                Case 10
                    g.DrawString(cad, font_, Brushes.CornflowerBlue, 0, 0)
                Case 20
                    g.DrawString(cad, font_, Brushes.Goldenrod, 0, 0)
                Case 30
                    g.DrawString(cad, font_, Brushes.DarkGreen, 0, 0)
                Case 40
                    g.DrawString(cad, font_, Brushes.IndianRed, 0, 0)
            End Select
            ' Forzamos al buffer a escribir
            g.Flush()
        End Using
        ' The font is disposed only here because both Graphics blocks above use it.
        font_.Dispose()
        Return final
    End Function

    ''' <summary>
    ''' The string holds two statements: a SET of the isometric id, then a CTE that left-joins the
    ''' welder, fitter and prefabrication records of each live union and groups by id_union. The
    ''' outer IF chain is checked in order: no record at all gives 0, soldada 0 gives 30, soldada 1
    ''' gives 40, montada 0 without welding gives 20, prefabrication only gives 10, anything else 0.
    ''' Example: prefabrication present, montada 1, no welding fails every test and gives 0.
    ''' </summary>
    Public Function consulta_color_codigo_union_produccion(ByVal id_isometrico As Integer, ByVal id_end As Integer) As String
        Return "SET @id_isometrico:=" & id_isometrico & ";
WITH datos as (SELECT 
u.id_union,
p.id_datos_prefabricacion_union as para_fabricar,
m.rechazo as montada,
s.rechazo as soldada
FROM gstpr_wm_uniones as u

LEFT JOIN gstpr_wm_datos_produccion_union_1soldadores as s on s.id_union=u.id_union AND s.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_produccion_union_2montadores as m on m.id_union=u.id_union AND m.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_prefabricacion_union as p on p.id_union=u.id_union AND p.f_eliminar IS NULL

WHERE u.f_eliminar IS NULL AND u.id_isometrico = @id_isometrico
GROUP BY u.id_union)
SELECT
d.id_union as id,
IF(ISNULL(d.para_fabricar) AND ISNULL(d.montada) AND ISNULL(d.soldada), 0, 
IF(d.soldada = 0, 30, 
IF(d.soldada = 1, 40, 
IF(d.montada = 0 AND ISNULL(d.soldada), 20, 
IF(NOT ISNULL(d.para_fabricar) AND ISNULL(d.montada) AND ISNULL(d.soldada), 10, 
0))))) as cod
FROM datos as d;"
    End Function

    ''' <summary>
    ''' Counts, per union, the remittance and report links of the required ENd of type id_end. The
    ''' IF chain gives 0 when no requirement exists, 30 when liberado is 1, 20 when there are more
    ''' remittances than reports, 40 when both counts are equal and above zero, otherwise 10.
    ''' Example: 2 remittances and 1 report give 20; a requirement with no remittance gives 10.
    ''' </summary>
    Public Function consulta_color_codigo_union_end(ByVal id_isometrico As Integer, ByVal id_end As Integer) As String
        Return "SET @id_end:=" & id_end & ", @id_isometrico:=" & id_isometrico & ";
WITH datos as (SELECT 
u.id_union,
r.id_end_requerido,
r.liberado,
GROUP_CONCAT(ri.id_end_remesa) as remesa,
GROUP_CONCAT(ri.id_end_informe) as informe,
count(ri.id_end_remesa) as cta_remesa,
count(ri.id_end_informe) as cta_informe
FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union AND r.id_end = @id_end AND r.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido AND ri.f_eliminar IS NULL
WHERE u.f_eliminar IS NULL AND u.id_isometrico = @id_isometrico
GROUP BY u.id_union)
SELECT
d.id_union as id,
IF(ISNULL(d.id_end_requerido) AND ISNULL(d.liberado), 0, IF(d.liberado=1, 30, IF(d.cta_remesa > 0 AND d.cta_remesa > d.cta_informe, 20, IF(d.cta_remesa > 0 AND d.cta_remesa = d.cta_informe, 40, 10)))) as cod
FROM datos as d;"
    End Function

    ''' <summary>
    ''' An id of -1 means search by code; any other id searches by id. Returns True when a
    ''' non-deleted remittance of the current _asunto matches.
    ''' </summary>
    Public Function existe_end_remesa(ByVal cod_end_remesa As String, ByVal id_end_remesa As Integer) As Boolean
        Dim existe_registro As Boolean = False
        Dim consulta_where As String
        If id_end_remesa = -1 Then
            ' Backslashes are doubled before quotes, so a code such as O'B becomes O''B and a
            ' trailing backslash cannot join with the closing quote.
            consulta_where = " AND cod_end_remesa = '" & Replace(Replace(cod_end_remesa, "\", "\\"), "'", "''") & "'"
        Else
            consulta_where = " AND id_end_remesa = " & id_end_remesa
        End If
        Dim res As String = Consulta_string("SELECT id_end_remesa FROM gstpr_wm_end_remesas WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & consulta_where, "id_end_remesa")
        ' An empty string from Consulta_string is treated as no match; a returned id leads to
        ' True, and only the Boolean reaches the caller.
        If res <> "" Then
            id_end_remesa = Integer.Parse(res)
            If IsNumeric(Integer.Parse(id_end_remesa)) Then
                existe_registro = True
            End If
        End If
        Return existe_registro
    End Function

    ''' <summary>
    ''' Same lookup as existe_end_remesa, against the reports table: -1 searches by code, any other
    ''' value by id, always within the current _asunto.
    ''' </summary>
    Public Function existe_end_informe(ByVal cod_end_informe As String, ByVal id_end_informe As Integer) As Boolean
        Dim existe_registro As Boolean = False
        Dim consulta_where As String
        If id_end_informe = -1 Then
            consulta_where = " AND cod_end_informe = '" & Replace(Replace(cod_end_informe, "\", "\\"), "'", "''") & "'"
        Else
            consulta_where = " AND id_end_informe = " & id_end_informe
        End If
        Dim res As String = Consulta_string("SELECT id_end_informe FROM gstpr_wm_end_informes WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & consulta_where, "id_end_informe")
        If res <> "" Then
            id_end_informe = Integer.Parse(res)
            If IsNumeric(Integer.Parse(id_end_informe)) Then
                existe_registro = True
            End If
        End If
        Return existe_registro
    End Function

    ''' <summary>
    ''' Builds a map from characteristic code to value, taking the free-text valor when id_valor is
    ''' 0 and the id_valor otherwise. Hashtable.Add throws if two rows share the same
    ''' cod_caracteristica.
    ''' </summary>
    Public Function datos_end_remesa(ByVal id_end_remesa As Integer) As Hashtable
        Dim hsh As New Hashtable
        Dim dt As DataTable = Consulta_datatable("SELECT c.cod_caracteristica, IF(r.id_valor=0, r.valor, r.id_valor) as valor FROM gstpr_wm_datos_caracteristicas_end_remesa as r LEFT JOIN gstpr_wm_caracteristicas as c on c.id_caracteristica=r.id_caracteristica WHERE r.f_eliminar IS NULL AND r.id_end_remesa = " & id_end_remesa)
        For Each dw In dt.Rows
            hsh.Add(dw("cod_caracteristica"), dw("valor"))
        Next
        Return hsh
    End Function

    ''' <summary>
    ''' Same map as datos_end_remesa, read from the report characteristics; duplicate codes also
    ''' throw here.
    ''' </summary>
    Public Function datos_end_informe(ByVal id_end_informe As Integer) As Hashtable
        Dim hsh As New Hashtable
        Dim dt As DataTable = Consulta_datatable("SELECT c.cod_caracteristica, IF(r.id_valor=0, r.valor, r.id_valor) as valor FROM gstpr_wm_datos_caracteristicas_end_informe as r LEFT JOIN gstpr_wm_caracteristicas as c on c.id_caracteristica=r.id_caracteristica WHERE r.f_eliminar IS NULL AND r.id_end_informe = " & id_end_informe)
        For Each dw In dt.Rows
            hsh.Add(dw("cod_caracteristica"), dw("valor"))
        Next
        Return hsh
    End Function

    ''' <summary>
    ''' Returns the id of the live production row for the union, creating one first when none
    ''' exists, so callers can rely on getting a row id either way.
    ''' </summary>
    Public Function existe_produccion_union(ByVal id_union As String) As Integer
        Dim id_datos_produccion_union As Integer = -1
        Dim id_produccion_union As String = Consulta_string("SELECT id_datos_produccion_union FROM gstpr_wm_datos_produccion_union WHERE f_eliminar IS NULL AND id_union = '" & Replace(Replace(id_union, "\", "\\"), "'", "''") & "'", "id_datos_produccion_union")
        If id_produccion_union <> "" Then
            id_datos_produccion_union = Integer.Parse(id_produccion_union)
        Else
            ' The new row records the union, the current _auth_id as creator and the current time;
            ' insert_tabla's return value becomes the result.
            Dim dt_crear_produccion_union As New DataTable
            dt_crear_produccion_union.Columns.Add("id_union")
            dt_crear_produccion_union.Columns.Add("e_crear")
            dt_crear_produccion_union.Columns.Add("f_crear")
            dt_crear_produccion_union.Rows.Add(id_union, _auth_id, Now)
            id_datos_produccion_union = insert_tabla(dt_crear_produccion_union, "gstpr_wm_datos_produccion_union")
        End If
        Return id_datos_produccion_union
    End Function

#Region "Creacion de datagridview"

    ''' <summary>
    ''' Binds a copy of dt through a BindingSource, so grid edits do not write into the caller's
    ''' table; the integer tag is kept on the grid for later identification.
    ''' </summary>
    Public Function crear_datagridview(ByVal dt As DataTable, ByVal nombre As String, ByVal formato As Integer, tag As Integer) As DataGridView
        Dim bindingsource1 As New BindingSource

        bindingsource1.DataSource = dt.Copy
        Dim dtg As New DataGridView
        dtg.Name = nombre
        dtg.Tag = tag
        dtg.BorderStyle = BorderStyle.Fixed3D
        dtg.CellBorderStyle = DataGridViewCellBorderStyle.Raised
        dtg.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText

        dtg.SuspendLayout()

        ' Binding happens inside the SuspendLayout block so the property changes that follow are
        ' laid out once at ResumeLayout.
        dtg.DataSource = bindingsource1

        dtg.ReadOnly = False

        dtg.Dock = DockStyle.Fill
        dtg.AllowUserToResizeColumns = False
        dtg.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dtg.AllowUserToAddRows = False
        dtg.ColumnHeadersHeight = 50
        dtg.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter

        dtg.ResumeLayout()
        ' Formatting runs after binding and layout, with the caller's format code selecting what
        ' formato_dtg applies.
        formato_dtg(formato, dtg)


        Return dtg
    End Function
    ''' <summary>
    ''' Creates an unbound grid with one text column per hashtable; keys other than the ones below
    ''' are ignored. Example: {name: Cota, readonly: 0} gives a column named Cota that is read-only.
    ''' </summary>
    Public Function crear_datagridview_vacio(ByVal hsh_column As List(Of Hashtable), ByVal nombre As String, ByVal tag As Integer) As DataGridView
        Dim dtg As New DataGridView

        dtg.Name = nombre
        dtg.Tag = tag
        dtg.AllowUserToAddRows = True
        dtg.AllowUserToDeleteRows = True
        dtg.AllowUserToOrderColumns = False
        dtg.AllowUserToResizeColumns = True
        dtg.AllowUserToResizeRows = True
        dtg.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dtg.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        dtg.BorderStyle = BorderStyle.FixedSingle
        dtg.CausesValidation = True
        dtg.CellBorderStyle = DataGridViewCellBorderStyle.Single
        dtg.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithAutoHeaderText
        dtg.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Raised
        dtg.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dtg.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter
        dtg.Dock = DockStyle.Fill
        dtg.Enabled = True
        dtg.EnableHeadersVisualStyles = True
        dtg.RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.Raised
        dtg.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.EnableResizing

        For t = 0 To hsh_column.Count - 1
            Dim dtgColumn1 As New DataGridViewTextBoxColumn
            Dim hsh As New Hashtable()
            hsh = hsh_column(t)
            dtgColumn1.MaxInputLength = 32767
            dtgColumn1.MinimumWidth = 5
            dtgColumn1.Frozen = False
            For Each de As DictionaryEntry In hsh
                ' name fills the header, the column name and the DataPropertyName, so a later data
                ' source can match the column by that name.
                If de.Key = "name" Then
                    dtgColumn1.HeaderText = de.Value
                    dtgColumn1.Name = de.Value
                    dtgColumn1.DataPropertyName = de.Value
                ElseIf de.Key = "fillweight" Then
                    ' The value is assigned through late binding, so it must convert to the
                    ' property's numeric type or the assignment throws.
                    dtgColumn1.FillWeight = de.Value
                ElseIf de.Key = "with" Then
                    dtgColumn1.Width = de.Value
                ElseIf de.Key = "readonly" Then
                    ' A value of "0" sets ReadOnly to True; any other value sets it to False.
                    If de.Value = "0" Then
                        dtgColumn1.ReadOnly = True
                    Else
                        dtgColumn1.ReadOnly = False
                    End If
                ElseIf de.Key = "visible" Then
                    ' A value of "0" makes the column visible; any other value hides it.
                    If de.Value = "0" Then
                        dtgColumn1.Visible = True
                    Else
                        dtgColumn1.Visible = False
                    End If
                ElseIf de.Key = "autosizemode" Then
                    ' Only the exact strings Fill and NotSet are handled; any other value leaves
                    ' the column's AutoSizeMode unchanged.
                    If de.Value = "Fill" Then
                        dtgColumn1.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    ElseIf de.Value = "NotSet" Then
                        dtgColumn1.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet
                    End If
                ElseIf de.Key = "resizable" Then
                    ' A value of "0" sets Resizable to True; any other value leaves it as NotSet,
                    ' inheriting from the grid.
                    If de.Value = "0" Then
                        dtgColumn1.Resizable = DataGridViewTriState.True
                    Else
                        dtgColumn1.Resizable = DataGridViewTriState.NotSet
                    End If

                End If
            Next
            dtg.Columns.AddRange(dtgColumn1)
        Next

        Return dtg
    End Function

    ''' <summary>
    ''' Adds a TipoFila column defaulting to main to the caller's own table before copying it, so dt
    ''' must not already contain that column or Add throws.
    ''' </summary>
    Public Function crear_datagridview_para_expandir(ByVal dt As DataTable, ByVal nombre As String, ByVal formato As Integer, tag As Integer) As DataGridView
        Dim col_tipo_fila As New DataColumn("TipoFila", GetType(String))
        col_tipo_fila.DefaultValue = "main"
        dt.Columns.Add(col_tipo_fila)
        Dim bindingsource1 As New BindingSource

        bindingsource1.DataSource = dt.Copy

        Dim dtg As New DataGridView
        dtg.Name = nombre
        dtg.Tag = tag
        dtg.BorderStyle = BorderStyle.Fixed3D
        dtg.CellBorderStyle = DataGridViewCellBorderStyle.Raised
        dtg.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText

        ' Agregar columna para el icono de expansión
        Dim imgColumn As New DataGridViewImageColumn()
        ' The Expand image column is added before binding, so it sits to the left of the data
        ' columns and shows the mas1 icon in each row.
        imgColumn.Name = "Expand"
        imgColumn.HeaderText = ""
        imgColumn.Width = 8
        imgColumn.Image = My.Resources.mas1 ' Asignar el icono
        imgColumn.ImageLayout = DataGridViewImageCellLayout.Zoom
        dtg.Columns.Add(imgColumn)

        dtg.SuspendLayout()

        ' Usamos un BindingSource para acceder a los datos
        dtg.DataSource = bindingsource1

        dtg.ReadOnly = False

        dtg.Dock = DockStyle.Fill
        dtg.AllowUserToResizeColumns = False
        dtg.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dtg.AllowUserToAddRows = False
        dtg.ColumnHeadersHeight = 50
        dtg.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter

        dtg.ResumeLayout()

        formato_dtg(formato, dtg)

        Return dtg
    End Function

    ''' <summary>
    ''' Declares every column before binding: names containing new_ anywhere, such as new_revisado
    ''' or id_new_x, become checkbox columns, and all others become text columns, each bound by
    ''' DataPropertyName.
    ''' </summary>
    Public Function crear_datagridview_con_chekboxcolum(ByVal dt As DataTable, ByVal nombre As String, ByVal formato As Integer, tag As Integer) As DataGridView
        Dim bindingsource1 As New BindingSource
        Dim dtAux As New DataTable
        dtAux = dt.Copy
        bindingsource1.DataSource = dtAux
        Dim dtg As New DataGridView
        dtg.Name = nombre
        dtg.Tag = tag
        dtg.BorderStyle = BorderStyle.Fixed3D
        dtg.CellBorderStyle = DataGridViewCellBorderStyle.Raised
        dtg.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText

        For Each column As DataColumn In dtAux.Columns
            If column.ColumnName.Contains("new_") Then
                Dim newColumn As New DataGridViewCheckBoxColumn()
                newColumn.DataPropertyName = column.ColumnName
                newColumn.Name = column.ColumnName
                newColumn.HeaderText = column.ColumnName
                dtg.Columns.AddRange(newColumn)
            Else
                Dim newColumn As New DataGridViewTextBoxColumn()
                newColumn.DataPropertyName = column.ColumnName
                newColumn.Name = column.ColumnName
                newColumn.HeaderText = column.ColumnName
                dtg.Columns.AddRange(newColumn)
            End If
        Next


        dtg.SuspendLayout()

        dtg.DataSource = bindingsource1

        dtg.Dock = DockStyle.Fill
        dtg.AllowUserToResizeColumns = False
        ' AllCells sizes each column to its content, unlike the Fill mode of the other builders.
        dtg.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        dtg.AllowUserToAddRows = False
        dtg.ColumnHeadersHeight = 50
        dtg.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter
        ' Unlike the other builders, formatting is applied here while layout is still suspended.
        formato_dtg(formato, dtg)
        dtg.ResumeLayout()


        Return dtg
    End Function
#End Region

End Class
