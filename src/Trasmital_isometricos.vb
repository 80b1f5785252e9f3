' Lists the isometric drawing files that arrived by mail for the current subject and are not yet
' managed, lets the user mark each one as a new isometric or a new revision, and saves those
' choices. On load, tabla_asignar_pdf_isometrico splits each file name into isometric code, sheet,
' revision and extension. It then looks the code up among existing isometrics to preselect one of
' the two flags. The result is shown in a checkbox grid named dtg_ficheros next to a toolbar
' button. activar_checkbox_trasmital toggles the flag cells, and the button handler reads the grid
' back into hashtables that Funciones stores in bulk. Every method builds its helpers from the
' public _asunto, _auth_id and _id_cliente, so the caller must set them before the form loads.
Imports DocumentFormat.OpenXml.Drawing
Imports MySql.Data.MySqlClient

Public Class Trasmital_isometricos

    ''' <summary>
    ''' Session values passed to each Funciones helper the methods create. _asunto is also the
    ''' subject that the isometric lookups are limited to.
    ''' </summary>
    Public _id_cliente, _auth_id As String
    Public _asunto, id_acceso As Int32
    Public _permisos, _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public formllamador As Form
    Public delegacion_auth_id As String = ""

    Public id_isometrico As Integer
    Public orden As Integer = 0
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""

    Private bt_seleccionados As List(Of String) = New List(Of String)
    Private ultimo_seleccionado As Integer
    Private hsh_elemento As New Hashtable()
    Private ruta_previsualizar As String

    Private ruta_destino_ficheros, cuenta_mail, pass As String
    ''' <summary>
    ''' id_tipo_fichero is the file type that the pending-file query filters on.
    ''' </summary>
    Private id_cuenta_mail_solvirel As Integer, id_tipo_fichero As Integer = 49
    Private pg As New ProgressBar
    Private cuenta_pg As Integer = 0
    Private Sub Trasmital_isometricos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fc As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)


        Dim dtg_ficheros As New DataGridView
        Dim tabla_ficheros As New DataTable
        ' The table arrives with twelve text columns, or with no columns at all when nothing is
        ' pending.
        tabla_ficheros = tabla_asignar_pdf_isometrico(_asunto)

        ' The grid is named "dtg_ficheros" because guardar_nuevo_isometrico_y_nueva_revision finds
        ' it again by that exact name. Renaming it here would leave the save handler working on an
        ' empty grid.
        dtg_ficheros = f.crear_datagridview_con_chekboxcolum(tabla_ficheros, "dtg_ficheros", 22, 1)
        ' Clicks are routed to activar_checkbox_trasmital, which toggles only the two flag columns
        ' whose headers contain "new".
        AddHandler dtg_ficheros.CellClick, AddressOf activar_checkbox_trasmital

        Dim bt_nuevo_isometrico As New Button
        bt_nuevo_isometrico = f.crear_cuadro_herramienta(5, "bt_gestionar", "", 1, 1)
        Dim ficheroa = "duplicar"
        ' The button image is fetched by resource name at run time, so a missing "duplicar"
        ' resource gives a button with no image rather than an error at this line.
        bt_nuevo_isometrico.BackgroundImage = My.Resources.ResourceManager.GetObject(ficheroa)
        bt_nuevo_isometrico.BackgroundImageLayout = ImageLayout.Zoom
        bt_nuevo_isometrico.TextImageRelation = TextImageRelation.ImageAboveText
        ' The button saves the flags currently shown in the grid. It does not reload the pending
        ' list.
        AddHandler bt_nuevo_isometrico.Click, AddressOf guardar_nuevo_isometrico_y_nueva_revision


        Dim tlp_dtg_ficheros As New TableLayoutPanel()
        ' The grid takes 16 columns by 10 rows starting at column 4, row 3. The button sits at
        ' column 19 across rows 0 and 1 of the same layout.
        tlp_trasmital_isometricos.Controls.Add(dtg_ficheros, 4, 3)
        tlp_trasmital_isometricos.SetColumnSpan(dtg_ficheros, 16)
        tlp_trasmital_isometricos.SetRowSpan(dtg_ficheros, 10)

        tlp_trasmital_isometricos.Controls.Add(bt_nuevo_isometrico, 19, 0)
        tlp_trasmital_isometricos.SetColumnSpan(bt_nuevo_isometrico, 1)
        tlp_trasmital_isometricos.SetRowSpan(bt_nuevo_isometrico, 2)

    End Sub
    ''' <summary>
    ''' Builds one row per pending file with the parsed name parts, any matching existing isometric
    ''' and revision ids, and the new_isometrico/new_revision flags. The result has no columns when
    ''' the query returns nothing.
    ''' </summary>
    Public Function tabla_asignar_pdf_isometrico(id_asunto As Integer) As DataTable
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fc As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim tabla_resultado As New DataTable
        Dim tabla As New DataTable

        ' Picks the hashed files of the configured type that are still flagged '0' in
        ' is_gestionado. They are reached through the downloaded mail and the mail account's
        ' download configuration for the given subject.
        tabla = f.Consulta_datatable("SELECT h.id_hash_file, h.nombre_file, id_upload
FROM DodoM_mail_uids_email_hash_files as h
LEFT JOIN DodoM_mail_uids_email_descargados as m on m.id_list_uid=h.id_list_uid
LEFT JOIN DodoM_mail_configuracion_descarga as d on d.id_cuenta_mail_solvirel=m.id_cuenta_mail_solvirel
WHERE h.id_tipo_fichero = " & id_tipo_fichero & " AND h.is_gestionado = '0' AND d.id_asunto = " & id_asunto & ";")
        If tabla.Rows.Count <> 0 Then
            ' Columns.Add with only a name creates String columns. Booleans and ids added later
            ' are therefore stored as text, such as "True"/"False", and the grid and save code
            ' compare against that text.
            tabla_resultado.Columns.Add("id_hash_file")
            tabla_resultado.Columns.Add("id_isometrico")
            tabla_resultado.Columns.Add("id_revision")
            tabla_resultado.Columns.Add("id_upload")
            tabla_resultado.Columns.Add("nombre_file")
            tabla_resultado.Columns.Add("cod_isometrico")
            tabla_resultado.Columns.Add("hoja")
            tabla_resultado.Columns.Add("revision")
            tabla_resultado.Columns.Add("ultima_revision")
            tabla_resultado.Columns.Add("extension")
            tabla_resultado.Columns.Add("new_isometrico")
            tabla_resultado.Columns.Add("new_revision")
            For Each row In tabla.Rows
                Dim nombre_fichero As String = ""
                Dim nombre_fichero_sin_extension As String = ""
                Dim cod_isometrico As String = ""
                Dim es_hoja As String = ""
                Dim cod_hoja As String = ""
                Dim num_rev_hoja As String = ""
                Dim num_rev As String = ""
                Dim extension As String = ""
                Dim id_isometrico As Integer = -1
                Dim id_isometrico_revision As Integer = -1
                Dim id_hash_file As Integer = -1
                Dim id_upload As Integer = -1
                Dim new_isometrico As Boolean = True
                Dim new_revision As Boolean = False
                Dim consulta_isometricos As New DataTable
                ' Normalizes a sheet marker such as "ISO-100-H001-R2.pdf" to "ISO-100-H01-R2.pdf"
                ' before any parsing. Only the first H00 that matches each position is shortened
                ' by one zero.
                nombre_fichero = row("nombre_file").ToString.Replace("H00", "H0")
                nombre_fichero_sin_extension = nombre_fichero
                id_hash_file = row("id_hash_file")
                id_upload = row("id_upload")
                ' Four branches cover the name shapes: sheet and revision, revision only, sheet
                ' only, and neither. Each branch fills the same variables and adds exactly one
                ' row.
                If nombre_fichero.Contains("-H") And nombre_fichero.Contains("-R") Then
                    If nombre_fichero.IndexOf(" ", nombre_fichero.IndexOf("-R")) >= 0 Then
                        ' The base name is cut at the first space after the revision marker, or at
                        ' the first dot after it when there is no such space, so any text after
                        ' that space is dropped. With neither, it is the whole name.
                        nombre_fichero_sin_extension = nombre_fichero.Substring(0, nombre_fichero.IndexOf(" ", nombre_fichero.IndexOf("-R")))
                    ElseIf nombre_fichero.IndexOf(".", nombre_fichero.IndexOf("-R")) >= 0 Then
                        nombre_fichero_sin_extension = nombre_fichero.Substring(0, nombre_fichero.IndexOf(".", nombre_fichero.IndexOf("-R")))
                    End If
                    ' The extension is the text after the last dot. A name with no dot gets the
                    ' whole name after the added dot.
                    extension = "." & nombre_fichero.Split(".")(nombre_fichero.Split(".").Count - 1)
                    ' IndexOf finds the first "-R", so the code ends there. For
                    ' "ISO-100-H01-R2.pdf", the base is "ISO-100-H01-R2" and the code is
                    ' "ISO-100-H01", which keeps the sheet part.
                    cod_isometrico = nombre_fichero_sin_extension.Substring(0, nombre_fichero_sin_extension.IndexOf("-R"))
                    ' es_hoja is everything after the first "-H" dash, "H01-R2" in the example.
                    ' cod_hoja is then its part before the next dash, "H01".
                    es_hoja = nombre_fichero_sin_extension.Substring(nombre_fichero_sin_extension.IndexOf("-H") + 1, nombre_fichero_sin_extension.Length - nombre_fichero_sin_extension.IndexOf("-H") - 1)
                    cod_hoja = es_hoja.Split("-")(0)
                    ' The revision is the text after the first "R" in es_hoja, so "H01-R2" gives
                    ' "2".
                    num_rev_hoja = es_hoja.Substring(es_hoja.IndexOf("R") + 1, es_hoja.Length - (es_hoja.IndexOf("R") + 1))
                    ' Backslashes and single quotes in the code are doubled so it stays inside the
                    ' MySQL string literal. The LEFT JOIN keeps an isometric that has no live
                    ' revision, and LIMIT 1 means at most one row is read.
                    consulta_isometricos = f.Consulta_datatable("SELECT i.id_isometrico, r.id_revision, r.revision FROM gstpr_wm_isometricos as i 
LEFT JOIN gstpr_wm_revision_isometrico as r on r.id_isometrico=i.id_isometrico AND r.f_eliminar IS NULL
WHERE i.f_eliminar IS NULL AND i.cod_isometrico = '" & cod_isometrico.Replace("\", "\\").Replace("'", "''") & "' AND i.id_asunto = " & _asunto & " LIMIT 1")

                    If consulta_isometricos.Rows.Count = 1 Then
                        num_rev = consulta_isometricos.Rows.Item(0)("revision").ToString
                        id_isometrico = consulta_isometricos.Rows.Item(0)("id_isometrico").ToString
                        ' id_revision is null when the isometric exists without a live revision.
                        ' The id then stays -1 and shows as empty in the grid.
                        If Not IsDBNull(consulta_isometricos.Rows.Item(0)("id_revision")) Then id_isometrico_revision = consulta_isometricos.Rows.Item(0)("id_revision").ToString
                    End If

                    ' A match in the database switches the row from new isometric to new revision.
                    ' Each row therefore starts with exactly one flag set.
                    If id_isometrico <> -1 Then
                        new_isometrico = False
                        new_revision = True
                    End If
                    ' The -1 markers become empty cells. "revision" holds the number parsed from
                    ' the file name, while "ultima_revision" holds the revision read from the
                    ' database.
                    tabla_resultado.Rows.Add(id_hash_file, IIf(id_isometrico = -1, "", id_isometrico), IIf(id_isometrico_revision = -1, "", id_isometrico_revision), id_upload,
                                                     nombre_fichero, cod_isometrico, cod_hoja, num_rev_hoja, num_rev, extension,
                                                     new_isometrico, new_revision)
                ElseIf Not nombre_fichero.Contains("-H") And nombre_fichero.Contains("-R") Then


                    If nombre_fichero.IndexOf(" ", nombre_fichero.IndexOf("-R")) >= 0 Then
                        nombre_fichero_sin_extension = nombre_fichero.Substring(0, nombre_fichero.IndexOf(" ", nombre_fichero.IndexOf("-R")))
                    ElseIf nombre_fichero.IndexOf(".", nombre_fichero.IndexOf("-R")) >= 0 Then
                        nombre_fichero_sin_extension = nombre_fichero.Substring(0, nombre_fichero.IndexOf(".", nombre_fichero.IndexOf("-R")))
                    End If
                    extension = "." & nombre_fichero.Split(".")(nombre_fichero.Split(".").Count - 1)
                    cod_isometrico = nombre_fichero_sin_extension.Substring(0, nombre_fichero_sin_extension.IndexOf("-R"))
                    cod_hoja = ""
                    ' The revision is the last dash segment with every "R" removed. For
                    ' "ISO-100-R3.pdf", the base is "ISO-100-R3", the code is "ISO-100" and the
                    ' revision is "3".
                    num_rev_hoja = nombre_fichero_sin_extension.Split("-")(nombre_fichero_sin_extension.Split("-").Count - 1).Replace("R", "")
                    consulta_isometricos = f.Consulta_datatable("SELECT i.id_isometrico, r.id_revision, r.revision FROM gstpr_wm_isometricos as i 
LEFT JOIN gstpr_wm_revision_isometrico as r on r.id_isometrico=i.id_isometrico AND r.f_eliminar IS NULL
WHERE i.f_eliminar IS NULL AND i.cod_isometrico = '" & cod_isometrico.Replace("\", "\\").Replace("'", "''") & "' AND i.id_asunto = " & _asunto & " LIMIT 1")

                    If consulta_isometricos.Rows.Count = 1 Then
                        num_rev = consulta_isometricos.Rows.Item(0)("revision").ToString
                        id_isometrico = consulta_isometricos.Rows.Item(0)("id_isometrico").ToString
                        If Not IsDBNull(consulta_isometricos.Rows.Item(0)("id_revision")) Then id_isometrico_revision = consulta_isometricos.Rows.Item(0)("id_revision").ToString
                    End If

                    If id_isometrico <> -1 Then
                        new_isometrico = False
                        new_revision = True
                    End If
                    tabla_resultado.Rows.Add(id_hash_file, IIf(id_isometrico = -1, "", id_isometrico), IIf(id_isometrico_revision = -1, "", id_isometrico_revision), id_upload,
                                                     nombre_fichero, cod_isometrico, cod_hoja, num_rev_hoja, num_rev, extension,
                                                     new_isometrico, new_revision)

                ElseIf nombre_fichero.Contains("-H") And Not nombre_fichero.Contains("-R") Then

                    ' With no revision marker, the base stops at the first space anywhere in the
                    ' name, or else at the first dot. For "ISO-100-H02.pdf", the base and code are
                    ' both "ISO-100-H02".
                    If nombre_fichero.Contains(" ") Then
                        nombre_fichero_sin_extension = nombre_fichero.Substring(0, nombre_fichero.IndexOf(" "))

                    ElseIf nombre_fichero.Contains(".") Then
                        nombre_fichero_sin_extension = nombre_fichero.Substring(0, nombre_fichero.IndexOf("."))
                    End If
                    extension = "." & nombre_fichero.Split(".")(nombre_fichero.Split(".").Count - 1)
                    cod_isometrico = nombre_fichero_sin_extension
                    ' In the example, es_hoja is "H02" and cod_hoja is "H02". With no revision
                    ' marker, the revision is fixed at "0".
                    es_hoja = nombre_fichero_sin_extension.Substring(nombre_fichero_sin_extension.IndexOf("-H") + 1, nombre_fichero_sin_extension.Length - nombre_fichero_sin_extension.IndexOf("-H") - 1)
                    cod_hoja = es_hoja.Split("-")(0)
                    num_rev_hoja = "0"

                    consulta_isometricos = f.Consulta_datatable("SELECT i.id_isometrico, r.id_revision, r.revision FROM gstpr_wm_isometricos as i 
LEFT JOIN gstpr_wm_revision_isometrico as r on r.id_isometrico=i.id_isometrico AND r.f_eliminar IS NULL
WHERE i.f_eliminar IS NULL AND i.cod_isometrico = '" & cod_isometrico.Replace("\", "\\").Replace("'", "''") & "' AND i.id_asunto = " & _asunto & " LIMIT 1")

                    If consulta_isometricos.Rows.Count = 1 Then
                        num_rev = consulta_isometricos.Rows.Item(0)("revision").ToString
                        id_isometrico = consulta_isometricos.Rows.Item(0)("id_isometrico").ToString
                        If Not IsDBNull(consulta_isometricos.Rows.Item(0)("id_revision")) Then id_isometrico_revision = consulta_isometricos.Rows.Item(0)("id_revision").ToString
                    End If
                    If id_isometrico <> -1 Then
                        new_isometrico = False
                        new_revision = True
                    End If

                    tabla_resultado.Rows.Add(id_hash_file, IIf(id_isometrico = -1, "", id_isometrico), IIf(id_isometrico_revision = -1, "", id_isometrico_revision), id_upload,
                                                     nombre_fichero, cod_isometrico, cod_hoja, num_rev_hoja, num_rev, extension,
                                                     new_isometrico, new_revision)
                ElseIf Not nombre_fichero.Contains("-H") And Not nombre_fichero.Contains("-R") Then

                    ' Neither marker is present, so the code is the name up to the first space or
                    ' dot, with no sheet and revision "0". "ISO-200.pdf" gives the code "ISO-200".
                    If nombre_fichero.Contains(" ") Then
                        nombre_fichero_sin_extension = nombre_fichero.Substring(0, nombre_fichero.IndexOf(" "))

                    ElseIf nombre_fichero.Contains(".") Then
                        nombre_fichero_sin_extension = nombre_fichero.Substring(0, nombre_fichero.IndexOf("."))
                    End If
                    extension = "." & nombre_fichero.Split(".")(nombre_fichero.Split(".").Count - 1)
                    cod_isometrico = nombre_fichero_sin_extension
                    cod_hoja = ""
                    num_rev_hoja = "0"

                    consulta_isometricos = f.Consulta_datatable("SELECT i.id_isometrico, r.id_revision, r.revision FROM gstpr_wm_isometricos as i 
LEFT JOIN gstpr_wm_revision_isometrico as r on r.id_isometrico=i.id_isometrico AND r.f_eliminar IS NULL
WHERE i.f_eliminar IS NULL AND i.cod_isometrico = '" & cod_isometrico.Replace("\", "\\").Replace("'", "''") & "' AND i.id_asunto = " & _asunto & " LIMIT 1")

                    If consulta_isometricos.Rows.Count = 1 Then
                        num_rev = consulta_isometricos.Rows.Item(0)("revision").ToString
                        id_isometrico = consulta_isometricos.Rows.Item(0)("id_isometrico").ToString
                        If Not IsDBNull(consulta_isometricos.Rows.Item(0)("id_revision")) Then id_isometrico_revision = consulta_isometricos.Rows.Item(0)("id_revision").ToString
                    End If

                    If id_isometrico <> -1 Then
                        new_isometrico = False
                        new_revision = True
                    End If
                    tabla_resultado.Rows.Add(id_hash_file, IIf(id_isometrico = -1, "", id_isometrico), IIf(id_isometrico_revision = -1, "", id_isometrico_revision), id_upload,
                                                     nombre_fichero, cod_isometrico, cod_hoja, num_rev_hoja, num_rev, extension,
                                                     new_isometrico, new_revision)

                End If


            Next
        End If

        ' Rows keep the order of the query result. Names that match no branch add no row.
        Return tabla_resultado
    End Function

    ''' <summary>
    ''' Flips a flag cell between "True" and "False" text, but only when the clicked cell is a
    ''' checkbox in a column whose header contains "new".
    ''' </summary>
    Private Sub activar_checkbox_trasmital(sender As DataGridView, e As DataGridViewCellEventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dgv As New DataGridView
        dgv = sender
        Dim celda_seleccionada As DataGridViewCheckBoxCell
        Dim lista As New List(Of String)
        ' Negative indices come from header clicks, so they are ignored along with clicks on cells
        ' that are not checkboxes.
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso TypeOf dgv.Item(e.ColumnIndex, e.RowIndex) Is DataGridViewCheckBoxCell Then
            For Each columna As DataGridViewColumn In dgv.Columns
                ' Column indices are kept as strings in lista, which is why they are parsed back
                ' to Integer below.
                If columna.HeaderText.Contains("new") Then
                    lista.Add(columna.Index)
                End If
            Next

            Dim columna_modificada As Integer = e.ColumnIndex
            celda_seleccionada = dgv.Item(e.ColumnIndex, e.RowIndex)
            ' An empty cell converts to Nothing, which is not "True", so the first click on it
            ' sets it to "True".
            Dim valor As String = celda_seleccionada.Value
            If valor = "True" Then
                valor = "False"
            Else
                valor = "True"
            End If
            ' Only the clicked column is written in the loop. The other flag column on the same
            ' row is left as it was, so both flags can end up true.
            If lista.Contains(columna_modificada) Then
                For Each columna In lista
                    celda_seleccionada = dgv.Item(Integer.Parse(columna), e.RowIndex)
                    If columna = columna_modificada Then
                        celda_seleccionada.Value = valor
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns the grid rows into two batches: rows flagged new_isometrico and rows flagged
    ''' new_revision. It passes each non-empty batch to Funciones and reports the counts.
    ''' </summary>
    Private Sub guardar_nuevo_isometrico_y_nueva_revision(sender As Object, e As EventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dtg_ficheros As New DataGridView
        ' If no grid named "dtg_ficheros" is found, the empty grid created above is kept, the row
        ' loop does nothing and no message appears.
        For Each ctrol As Control In f.ObtenerControles(Of DataGridView)(tlp_trasmital_isometricos)
            If ctrol.Name = "dtg_ficheros" Then
                dtg_ficheros = ctrol
                Exit For
            End If
        Next

        Dim listado_nuevos_isometricos As New List(Of Hashtable)
        Dim listado_nuevas_revisiones As New List(Of Hashtable)

        For Each row In dtg_ficheros.Rows
            ' The hash is built from the isometric code followed by the parsed revision. Code
            ' "ISO-100" with revision "3" hashes the string "ISO-1003".
            Dim md5 As String = f.CreateMD5string(dtg_ficheros.Rows(row.index).Cells("cod_isometrico").Value & dtg_ficheros.Rows(row.index).Cells("revision").Value)
            Dim isometrico_hash As Hashtable
            ' Flags are compared as the text "True", as stored in the table. A row with both flags
            ' set goes into both batches.
            If Not IsDBNull(dtg_ficheros.Rows(row.index).Cells("new_isometrico").Value) Then
                If dtg_ficheros.Rows(row.index).Cells("new_isometrico").Value = "True" Then
                    isometrico_hash = New Hashtable From {
                    {"cod_isometrico", dtg_ficheros.Rows(row.index).Cells("cod_isometrico").Value},
                    {"revision", dtg_ficheros.Rows(row.index).Cells("revision").Value},
                    {"hash_revision", md5},
                    {"id_upload", dtg_ficheros.Rows(row.index).Cells("id_upload").Value},
                    {"id_hash_file", dtg_ficheros.Rows(row.index).Cells("id_hash_file").Value}
                }
                    listado_nuevos_isometricos.Add(isometrico_hash)
                End If
            End If
            Dim revision_hash As Hashtable
            If Not IsDBNull(dtg_ficheros.Rows(row.index).Cells("new_revision").Value) Then
                If dtg_ficheros.Rows(row.index).Cells("new_revision").Value = "True" Then
                    ' Revision records carry the existing isometric and revision ids, empty text
                    ' fields and today's date as yyyy-MM-dd.
                    revision_hash = New Hashtable From {
                    {"id_revision", dtg_ficheros.Rows(row.index).Cells("id_revision").Value},
                    {"id_isometrico", dtg_ficheros.Rows(row.index).Cells("id_isometrico").Value},
                    {"revision", dtg_ficheros.Rows(row.index).Cells("revision").Value},
                    {"hash_revision", md5},
                    {"revision_texto", ""},
                    {"observaciones", ""},
                    {"plano", ""},
                    {"pdf_plano", ""},
                    {"fecha_revision", Now.ToString("yyyy-MM-dd")},
                    {"id_upload", dtg_ficheros.Rows(row.index).Cells("id_upload").Value},
                    {"id_hash_file", dtg_ficheros.Rows(row.index).Cells("id_hash_file").Value}
                }
                    listado_nuevas_revisiones.Add(revision_hash)
                End If
            End If

        Next

        Dim id_isometrico_generado As Integer = -1
        Dim id_revision_generado As Integer = -1
        ' The bulk helpers are called only for non-empty batches, so an unused id stays -1.
        If listado_nuevos_isometricos.Count > 0 Then
            id_isometrico_generado = f.crear_nuevo_isometrico_multiple(listado_nuevos_isometricos)
        End If
        If listado_nuevas_revisiones.Count > 0 Then
            id_revision_generado = f.anadir_nuevas_revisiones_multiple(listado_nuevas_revisiones)
        End If
        ' The message appears when either helper returns something other than -1. The counts it
        ' shows are the batch sizes, not values returned by the helpers.
        If Not id_isometrico_generado = -1 Or Not id_revision_generado = -1 Then
            MsgBox("Se han realizado " & listado_nuevos_isometricos.Count & " nuevos isometricos y se han actualizado " & listado_nuevas_revisiones.Count & " nuevas revisiones.")
        End If
    End Sub

End Class
