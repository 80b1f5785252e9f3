''' <summary>
''' Pantalla anterior de control de materiales (la abre Control_Materiales_Panel): consulta, sin
''' filtros, el catálogo de materiales, las importaciones y las asignaciones de destino del asunto.
''' </summary>
Public Class Control_Materiales
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' _asunto must be set after New and before the form is shown, because every load passes it to
    ''' all three queries.
    ''' </summary>
    Public _asunto As Integer
    Public _auth_id As String
    Public _id_cliente As String
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public formllamador As Form

    Private ReadOnly tabs As New TabControl With {.Dock = DockStyle.Fill}
    Private ReadOnly dgvCatalogo As New DataGridView
    Private ReadOnly dgvImportaciones As New DataGridView
    Private ReadOnly dgvAsignaciones As New DataGridView

    Public Sub New()
        Me.Name = "Control_Materiales"
        Me.Text = "Control de materiales"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Size = New Size(1100, 700)
        Dim bt_recargar As New Button With {.Text = "Recargar", .Dock = DockStyle.Top, .Height = 30}
        AddHandler bt_recargar.Click, Sub() cargar_datos()
        ' Each tuple pairs a tab title with its grid, so all three grids get the same read-only
        ' setup and their own page.
        For Each par In {Tuple.Create("Catálogo de materiales", dgvCatalogo), Tuple.Create("Importaciones", dgvImportaciones), Tuple.Create("Asignaciones", dgvAsignaciones)}
            Dim dgv As DataGridView = par.Item2
            dgv.Dock = DockStyle.Fill
            dgv.ReadOnly = True
            dgv.AllowUserToAddRows = False
            dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            Dim pg As New TabPage(par.Item1)
            pg.Controls.Add(dgv)
            tabs.TabPages.Add(pg)
        Next
        ' The tabs are added before the button so docking places the button at the top first and
        ' the tabs fill the rest.
        Me.Controls.Add(tabs)
        Me.Controls.Add(bt_recargar)
        ' Loading on Load, not in the constructor, lets the caller assign _asunto first.
        AddHandler Me.Load, Sub() cargar_datos()
    End Sub

    Private Sub cargar_datos()
        Try
            Me.Cursor = Cursors.WaitCursor
            ' If a query throws, grids assigned before it keep the new data, later grids keep
            ' their old data, and one warning is shown.
            dgvCatalogo.DataSource = ControlMaterialesConsultas.ConsultarCatalogoMateriales(_asunto)
            dgvImportaciones.DataSource = ControlMaterialesConsultas.ConsultarImportaciones(_asunto)
            dgvAsignaciones.DataSource = ControlMaterialesConsultas.ConsultarAsignaciones(_asunto)
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar los materiales: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Finally resets the cursor on success and on failure.
            Me.Cursor = Cursors.Default
        End Try
    End Sub

End Class
