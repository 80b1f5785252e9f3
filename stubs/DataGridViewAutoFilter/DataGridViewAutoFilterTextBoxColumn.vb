' Stand-in for the DataGridViewAutoFilter library (no registry serves it): a text box column whose
' header has a drop-down list of the column's values; choosing one filters the grid's bound
' DataView / BindingSource (Filter / RowFilter), and RemoveFilter clears every such filter.
Imports System.ComponentModel
Imports System.Globalization

Namespace DataGridViewAutoFilter

    Public Class DataGridViewAutoFilterTextBoxColumn
        Inherits DataGridViewTextBoxColumn

        Public Sub New()
            MyBase.New()
            HeaderCell = New DataGridViewAutoFilterColumnHeaderCell()
            SortMode = DataGridViewColumnSortMode.Programmatic
        End Sub

        ''' <summary>Quita el filtro de todas las columnas de autofiltro de la rejilla.</summary>
        Public Shared Sub RemoveFilter(dataGridView As DataGridView)
            ' A null grid just returns here, and a grid without a usable data source does nothing
            ' in Aplicar; the public DataGridViewAutoFilter library throws ArgumentNullException
            ' and ArgumentException in those cases.
            If dataGridView Is Nothing Then Return
            For Each col As DataGridViewColumn In dataGridView.Columns
                Dim cab = TryCast(col.HeaderCell, DataGridViewAutoFilterColumnHeaderCell)
                If cab IsNot Nothing Then cab.Filtro = Nothing
            Next
            DataGridViewAutoFilterColumnHeaderCell.Aplicar(dataGridView)
        End Sub
    End Class

    ''' <summary>Cabecera con botón desplegable: (Todos), (Vacías), (No vacías) y los valores distintos de la columna.</summary>
    Friend Class DataGridViewAutoFilterColumnHeaderCell
        Inherits DataGridViewColumnHeaderCell

        Private Const AnchoBoton As Integer = 16
        Friend Filtro As String

        Private ReadOnly Property Campo As String
            Get
                Return "[" & OwningColumn.DataPropertyName.Replace("]", "\]") & "]"
            End Get
        End Property

        Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer,
                                      dataGridViewElementState As DataGridViewElementStates, value As Object, formattedValue As Object,
                                      errorText As String, cellStyle As DataGridViewCellStyle, advancedBorderStyle As DataGridViewAdvancedBorderStyle,
                                      paintParts As DataGridViewPaintParts)
            MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, dataGridViewElementState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
            Dim r = Boton(cellBounds)
            ControlPaint.DrawComboButton(graphics, r, If(Filtro Is Nothing, ButtonState.Normal, ButtonState.Checked))
        End Sub

        Private Shared Function Boton(celda As Rectangle) As Rectangle
            Dim alto = Math.Min(celda.Height - 4, AnchoBoton)
            Return New Rectangle(celda.Right - AnchoBoton - 3, celda.Top + (celda.Height - alto) \ 2, AnchoBoton, alto)
        End Function

        Protected Overrides Sub OnMouseDown(e As DataGridViewCellMouseEventArgs)
            If e.Button = MouseButtons.Left AndAlso e.X >= Size.Width - AnchoBoton - 4 Then
                MostrarLista()
            Else
                MyBase.OnMouseDown(e)
            End If
        End Sub

        ''' <summary>Vista de datos tras la rejilla (BindingSource o DataView).</summary>
        Private Shared Function Lista(dgv As DataGridView) As IBindingListView
            ' Besides a BindingSource, this stub filters any IBindingListView reached through the
            ' grid's binding context, such as a bound DataView, while the public library requires
            ' the DataSource to be a BindingSource that supports filtering.
            If dgv.DataSource Is Nothing OrElse dgv.BindingContext Is Nothing Then Return Nothing
            Dim bs = TryCast(dgv.DataSource, BindingSource)
            If bs IsNot Nothing Then Return bs
            Return TryCast(DirectCast(dgv.BindingContext(dgv.DataSource, dgv.DataMember), CurrencyManager).List, IBindingListView)
        End Function

        Private Shared Function Vista(l As IBindingListView) As DataView
            Dim bs = TryCast(l, BindingSource)
            Return TryCast(If(bs IsNot Nothing, bs.List, l), DataView)
        End Function

        ''' <summary>Une los filtros de todas las columnas y los pone en la vista.</summary>
        Friend Shared Sub Aplicar(dgv As DataGridView)
            Dim l = Lista(dgv)
            If l Is Nothing Then Return
            Dim expr = Expresion(dgv, Nothing)
            If String.IsNullOrEmpty(expr) Then
                l.RemoveFilter()
            Else
                l.Filter = expr
            End If
        End Sub

        Private Shared Function Expresion(dgv As DataGridView, sin As DataGridViewAutoFilterColumnHeaderCell) As String
            Dim partes As New List(Of String)
            For Each col As DataGridViewColumn In dgv.Columns
                Dim cab = TryCast(col.HeaderCell, DataGridViewAutoFilterColumnHeaderCell)
                If cab IsNot Nothing AndAlso cab IsNot sin AndAlso cab.Filtro IsNot Nothing Then partes.Add("(" & cab.Filtro & ")")
            Next
            Return String.Join(" AND ", partes)
        End Function

        ''' <summary>Valores distintos de la columna entre las filas que dejan pasar los filtros de las demás columnas.</summary>
        Friend Function Valores() As List(Of String)
            Dim dgv = DataGridView
            Dim res As New SortedSet(Of String)(StringComparer.CurrentCultureIgnoreCase)
            Dim l = Lista(dgv)
            Dim dv = If(l Is Nothing, Nothing, Vista(l))
            If dv IsNot Nothing AndAlso dv.Table.Columns.Contains(OwningColumn.DataPropertyName) Then
                Dim otra As New DataView(dv.Table, Expresion(dgv, Me), "", DataViewRowState.CurrentRows)
                For Each fila As DataRowView In otra
                    Dim v = fila(OwningColumn.DataPropertyName)
                    If v IsNot Nothing AndAlso Not IsDBNull(v) Then res.Add(Convert.ToString(v, dv.Table.Locale))
                Next
            ElseIf l IsNot Nothing Then
                Dim pd = TypeDescriptor.GetProperties(If(l.Count > 0, l(0), Nothing)).Find(OwningColumn.DataPropertyName, True)
                For Each item In l
                    Dim v = pd?.GetValue(item)
                    If v IsNot Nothing AndAlso Not IsDBNull(v) Then res.Add(Convert.ToString(v, CultureInfo.CurrentCulture))
                Next
            End If
            res.Remove("")
            Return res.ToList()
        End Function

        ''' <summary>Filtra por un valor (Nothing = todos; los textos de vacías/no vacías, esas condiciones).</summary>
        Friend Sub Elegir(texto As String)
            Dim idioma = LanguageHandler.Actual
            Dim comoTexto = "Convert(" & Campo & ", 'System.String')"
            If texto Is Nothing OrElse texto = idioma.Todos Then
                Filtro = Nothing
            ElseIf texto = idioma.Vacias Then
                Filtro = Campo & " IS NULL OR " & comoTexto & " = ''"
            ElseIf texto = idioma.NoVacias Then
                Filtro = Campo & " IS NOT NULL AND " & comoTexto & " <> ''"
            Else
                Filtro = comoTexto & " = '" & texto.Replace("'", "''") & "'"
            End If
            Aplicar(DataGridView)
            DataGridView.InvalidateCell(Me)
        End Sub

        Private Sub MostrarLista()
            Dim dgv = DataGridView
            Dim idioma = LanguageHandler.Actual
            Dim menu As New ContextMenuStrip()
            For Each t In New String() {idioma.Todos, idioma.Vacias, idioma.NoVacias}.Concat(Valores())
                Dim item = menu.Items.Add(t)
                AddHandler item.Click, Sub(s, e) Elegir(DirectCast(s, ToolStripItem).Text)
            Next
            Dim r = dgv.GetCellDisplayRectangle(ColumnIndex, -1, False)
            menu.Show(dgv, New Point(r.Left, r.Bottom))
        End Sub
    End Class

    ''' <summary>Textos del desplegable en el idioma de Settings.Default.Language ("es" o inglés).</summary>
    Friend Class LanguageHandler
        Private Shared handler As New LanguageHandler()
        Friend Todos, Vacias, NoVacias As String

        Private Sub New()
            CheckUserChoice()
        End Sub

        Friend Shared ReadOnly Property Actual As LanguageHandler
            Get
                Return handler
            End Get
        End Property

        Private Sub CheckUserChoice()
            If String.Equals(Properties.Settings.Default.Language, "es", StringComparison.OrdinalIgnoreCase) Then
                Todos = "(Todos)" : Vacias = "(Vacías)" : NoVacias = "(No vacías)"
            Else
                Todos = "(All)" : Vacias = "(Blanks)" : NoVacias = "(NonBlanks)"
            End If
        End Sub
    End Class

End Namespace

Namespace DataGridViewAutoFilter.Properties

    ''' <summary>Preferencia de idioma del autofiltro, guardada en la configuración de usuario.</summary>
    Friend NotInheritable Class Settings
        Inherits Configuration.ApplicationSettingsBase

        Private Shared ReadOnly _default As Settings = CType(Synchronized(New Settings()), Settings)

        Public Shared ReadOnly Property [Default] As Settings
            Get
                Return _default
            End Get
        End Property

        <Configuration.UserScopedSetting(), Configuration.DefaultSettingValue("en")>
        Public Property Language As String
            Get
                Return CStr(Me("Language"))
            End Get
            Set(value As String)
                Me("Language") = value
            End Set
        End Property
    End Class

End Namespace
