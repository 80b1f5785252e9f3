Imports System.IO
Imports System.Text

''' <summary>
''' Abre el .xls/.xlsx del cliente con el outstanding de ensayos (NDE) y lo compara unión a
''' unión con lo que tenemos en base de datos. La llave es isométrico + spool + número de
''' unión + END, que es con la que el cliente reclama y con la que nosotros controlamos.
''' Las columnas del cliente se traen tal cual vienen; las nuestras llevan el prefijo "ND ".
''' La última columna, "Coincide", dice si el requerido de ese ensayo sigue vivo en nuestro
''' sistema (pendiente o en remesa).
''' </summary>
Public Class NdeFieldOutstandingForm
    Inherits Form

    Private ReadOnly _idAsunto As Integer

    Private grid As DataGridView
    Private lbEstado As Label
    Private btAbrir As Button
    Private btExcel As Button
    Private chkSoloDiscrepancias As CheckBox
    Private chkIncluirSoloNuestras As CheckBox

    '''<summary>Tabla de la comparación, en memoria, para poder exportarla con la misma cabecera.</summary>
    Private _dt As DataTable

    Private _ruta As String = ""

    '''<summary>Estado que se pone cuando no hay ningún NDE requerido con ese END.</summary>
    Private Const EstadoSinRequerido As String = "SIN REQUERIDO"

    '''<summary>Columna que marca de quién sale la fila.</summary>
    Friend Const OrigenCliente As String = "CLIENTE"
    Friend Const OrigenNuestro As String = "SOLO JALNOVIO"

    '''<summary>Causa por la que en nuestro sistema no coincide con la del cliente.</summary>
    Friend Const MotivoOk As String = ""
    Friend Const MotivoNoEnWm As String = "NO ESTA EN WM"
    Friend Const MotivoTipoSinEnd As String = "TIPO SIN END"
    Friend Const MotivoOtroEnd As String = "SIN REQUERIDO DE ESE END"
    Friend Const MotivoFueraMuestreo As String = "FUERA DE MUESTREO"
    Friend Const MotivoSoloNuestro As String = "NO LO RECLAMA"

    '''<summary>Columnas del fichero del cliente, con sus nombres de origen.</summary>
    Friend Shared ReadOnly ColumnasCliente As String() = {
        "Sl No.", "Priority", "Testpack", "Iso Number", "Rev", "Service class", "Spool No", "Weld No.",
        "Weld Point", "Weld Type", "Weld Cat", "Welder ID", "Weld Date", "Matl", "Size", "Thk",
        "NDE Reqd", "Selected Date", "Welded", "NDE Requested"}

    '''<summary>Columnas nuestras, con el prefijo "ND " que las distingue.</summary>
    Friend Shared ReadOnly ColumnasNuestras As String() = {
        "ND Origen", "ND Campo/Taller", "ND Diametro", "ND Especificacion", "ND Tipo union",
        "ND Estado", "ND Remesa", "ND Informe", "ND Motivo", "Coincide"}

    ''' <summary>Pares de columna comparada, la del cliente contra la nuestra: si están las
    ''' dos y difieren, la celda se pinta.</summary>
    Friend Shared ReadOnly ParesComparados As String()() = {
        New String() {"Size", "ND Diametro"},
        New String() {"Service class", "ND Especificacion"},
        New String() {"Weld Type", "ND Tipo union"}
    }

    '''<summary>Texto que dice el mensaje para cada causa.</summary>
    Friend Shared ReadOnly ExplicacionMotivo As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {MotivoNoEnWm, "El cliente reclama una unión que no encontramos en el welding map." & vbCrLf &
                       "Puede faltar por cargar, o no coincidir el isométrico, el spool o el número de unión." & vbCrLf &
                       "ES EL CASO A REVISAR: si no está, no la estamos controlando."},
        {MotivoTipoSinEnd, "La unión existe pero es de un tipo que no lleva END: BC atornillada, THD roscada," & vbCrLf &
                           "LUG oreja o DMY. En estos tipos no hay ensayo que hacer." & vbCrLf &
                           "Si el cliente insiste, o el tipo está mal en su fichero o lo está en el nuestro."},
        {MotivoOtroEnd, "La unión tiene requeridos vivos de otros ensayos, pero NINGUNO del que" & vbCrLf &
                        "reclama el cliente." & vbCrLf & vbCrLf &
                        "NO se puede concluir de aqui que no le toque. Este listado lee la tabla de" & vbCrLf &
                        "requeridos (lo marcado); Marcaje enseña ademas lo que las reglas piden aunque" & vbCrLf &
                        "no este marcado todavia, asi que las dos pantallas pueden discrepar sin que" & vbCrLf &
                        "ninguna mienta. Dos causas posibles, y hay que distinguirlas a mano:" & vbCrLf & vbCrLf &
                        "  a) Pendiente de marcar: la regla lo pide y nadie ha creado el requerido." & vbCrLf &
                        "  b) Tecnica distinta: la union resuelve por UT/PAUT en vez de radiografia," & vbCrLf &
                        "     y entonces al cliente hay que contestarle, no ensayar." & vbCrLf & vbCrLf &
                        "Abrir la unión en Marcaje para ver cual de las dos es."},
        {MotivoFueraMuestreo, "Soldadura sin ese END porque el muestreo por porcentaje no la seleccionó." & vbCrLf &
                              "No es un error: el alcance contratado no cubre todas las uniones." & vbCrLf &
                              "En 170380 pasa en el 40 % de las SW y el 26 % de las BW."},
        {MotivoSoloNuestro, "Nosotros la tenemos pendiente y el cliente no la reclama en este listado." & vbCrLf &
                            "Puede ser que su fichero sea anterior, o que no la tenga en su alcance."}
    }

    Public Sub New(idAsunto As Integer)
        _idAsunto = idAsunto
        ConstruirUi()
    End Sub

    Private Sub ConstruirUi()
        Text = "Outstanding NDE del cliente · comparación con JalnoVio"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1400, 720)
        MinimumSize = New Size(900, 480)
        ' Opening maximised means the Size only applies when the window is restored.
        WindowState = FormWindowState.Maximized

        Dim barra As New FlowLayoutPanel With {
            .Dock = DockStyle.Top, .Height = 44, .FlowDirection = FlowDirection.LeftToRight,
            .Padding = New Padding(6, 6, 0, 0)}

        btAbrir = New Button With {.Text = "Abrir fichero…", .Width = 130, .Height = 30}
        AddHandler btAbrir.Click, AddressOf OnAbrir

        ' Stays disabled until a comparison returns at least one row.
        btExcel = New Button With {.Text = "Exportar…", .Width = 110, .Height = 30, .Enabled = False}
        AddHandler btExcel.Click, AddressOf OnExportar

        chkSoloDiscrepancias = New CheckBox With {
            .Text = "Solo discrepancias", .AutoSize = True, .Checked = True, .Margin = New Padding(12, 8, 0, 0)}
        AddHandler chkSoloDiscrepancias.CheckedChanged, Sub() AplicarFiltro()

        chkIncluirSoloNuestras = New CheckBox With {
            .Text = "Incluir las que el cliente no reclama", .AutoSize = True, .Checked = False,
            .Margin = New Padding(12, 8, 0, 0)}
        AddHandler chkIncluirSoloNuestras.CheckedChanged, Sub() AplicarFiltro()

        Dim btCerrar As New Button With {.Text = "Cerrar", .Width = 90, .Height = 30,
                                         .Margin = New Padding(12, 0, 0, 0)}
        AddHandler btCerrar.Click, Sub() Close()

        barra.Controls.AddRange(New Control() {btAbrir, btExcel, chkSoloDiscrepancias,
                                               chkIncluirSoloNuestras, btCerrar})

        lbEstado = New Label With {
            .Dock = DockStyle.Top, .Height = 24, .ForeColor = Color.DimGray,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Text = "  Abre el «Outstanding NDE» que ha mandado el cliente (.xls)."}

        grid = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells}
        PorcentajeEndGridEstilo.AplicarPielGrid(grid)
        ' pintar las filas DESPUÉS del estilo del grid, para que no gane una franja
        AddHandler grid.CellFormatting, AddressOf PintarFila
        AddHandler grid.CellFormatting, AddressOf PonerTooltipMotivo

        Controls.Add(grid)
        Controls.Add(lbEstado)
        Controls.Add(barra)

        ' menú para copiar al portapapeles desde los grids del formulario
        AddHandler Shown, Sub()
                              Try
                                  ' A failure attaching the copy menu is ignored, so the form
                                  ' still shows.
                                  DataGridViewMenuCopiar.AdjuntarEnContenedor(Me)
                              Catch
                              End Try
                          End Sub
    End Sub

    Private Sub OnAbrir(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog()
            dlg.Title = "Outstanding NDE del cliente"
            dlg.Filter = "Excel del cliente (*.xls;*.xlsx)|*.xls;*.xlsx|Todos (*.*)|*.*"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            _ruta = dlg.FileName
        End Using
        Comparar()
    End Sub

    ''' <summary>Lee el fichero del cliente y lo cruza con JalnoVio. Las consultas van fuera del
    ''' hilo de la interfaz.</summary>
    Private Async Sub Comparar()
        Cursor = Cursors.WaitCursor
        ' The button stays disabled until the Finally block, so a second comparison cannot
        ' overlap the one running.
        btAbrir.Enabled = False
        lbEstado.Text = "  Leyendo el fichero y cotejando con JalnoVio…"
        lbEstado.Refresh()
        Try
            ' The fields are copied to locals so the background lambda reads no form state.
            ' Cotejar is Shared and uses no controls, so it can run off the UI thread.
            Dim ruta = _ruta
            Dim idAsunto = _idAsunto
            Dim resultado = Await Task.Run(Function()
                                               Dim lectura = NdeFieldOutstandingFichero.Leer(ruta)
                                               Dim tabla = Cotejar(idAsunto, lectura)
                                               Return New With {.Lectura = lectura, .Tabla = tabla}
                                           End Function)
            ' The form may have been closed while the task ran. After that its controls must
            ' not be touched.
            If IsDisposed Then Return
            _dt = resultado.Tabla
            AplicarFiltro()
            btExcel.Enabled = _dt IsNot Nothing AndAlso _dt.Rows.Count > 0

            ' These filter strings repeat the literal text of OrigenCliente, OrigenNuestro and
            ' the motive constants. Renaming a constant without changing them here silently
            ' makes the counts zero.
            Dim nCliente = _dt.Select("[ND Origen] = 'CLIENTE'").Length
            Dim nNuestro = _dt.Select("[ND Origen] = 'SOLO JALNOVIO'").Length
            Dim nASubsanar = _dt.Select("[ND Motivo] IN ('NO ESTA EN WM','SIN REQUERIDO DE ESE END')").Length
            ' A client row with no motive but not matching has a required test that is
            ' released or has a report, so it is done on our side.
            Dim nYaResueltas = _dt.Select("[ND Origen] = 'CLIENTE' AND Coincide = 'NO' AND [ND Motivo] = ''").Length
            lbEstado.Text = "  " & Path.GetFileName(ruta) & " · hoja " & resultado.Lectura.Hoja &
                            " · cabecera en la fila " & resultado.Lectura.FilaCabecera.ToString(
                                System.Globalization.CultureInfo.InvariantCulture) &
                            " · " & nCliente.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                            " del cliente" & If(resultado.Lectura.Omitidas > 0,
                                                 " (" & resultado.Lectura.Omitidas.ToString(
                                                     System.Globalization.CultureInfo.InvariantCulture) &
                                                 " sin iso/weld, omitidas)", "") &
                            " · " & nASubsanar.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                            " a revisar · " & nYaResueltas.ToString(
                                System.Globalization.CultureInfo.InvariantCulture) &
                            " ya resueltas por nosotros · " & nNuestro.ToString(
                                System.Globalization.CultureInfo.InvariantCulture) &
                            " pendientes nuestras que no reclama"
        Catch ex As Exception
            If Not IsDisposed Then
                lbEstado.Text = "  Error: " & ex.Message
                MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Finally
            If Not IsDisposed Then
                btAbrir.Enabled = True
                Cursor = Cursors.Default
            End If
        End Try
    End Sub

#Region "Cotejo con la base de datos"

    ''' <summary>Monta la tabla del cruce: lo del cliente con lo nuestro al lado y, abajo, las
    ''' uniones que nosotros tenemos y el cliente no reclama.</summary>
    Private Shared Function Cotejar(idAsunto As Integer, lectura As NdeFieldOutstandingFichero.ResultadoLectura) As DataTable
        Dim dt As New DataTable()

        ' columnas del cliente, con sus nombres de origen
        For Each nombre In ColumnasCliente
            dt.Columns.Add(nombre, GetType(String))
        Next
        ' las nuestras, con el prefijo "ND " que las distingue
        For Each nombre In ColumnasNuestras
            dt.Columns.Add(nombre, GetType(String))
        Next

        ' With nothing read, this returns a table with headers only. Export stays disabled
        ' because it has no rows.
        If lectura Is Nothing OrElse lectura.Filas.Count = 0 Then Return dt

        ' Blank isometrics are dropped and duplicates are merged ignoring case, so each one
        ' appears once in the IN list.
        Dim isos = lectura.Filas.Select(Function(f) f.Isometrico.Trim()).Where(Function(s) s.Length > 0).
                                 Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        ' datos de la soldadura por isométrico, spool y número de unión
        Dim datos = CargarDatosUnion(idAsunto, isos)
        Dim estados = CargarEstados(idAsunto, lectura.Filas)

        Dim claves As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each f As NdeFieldOutstandingFichero.FilaOutstanding In lectura.Filas
            Dim kUnion = ClaveUnion(f.Isometrico, f.Spool, f.Weld)
            Dim k = Clave(f.Isometrico, f.Spool, f.Weld, f.NdeReqd)
            ' The key is recorded before the substituted-weld skip below on purpose.
            ' Substituted rows the client claims must still count as claimed, or the second
            ' loop would list them again as "NO LO RECLAMA".
            claves.Add(k)
            ' si la unión ya la han sustituido por una CWR, C ó R, lo que el cliente
            ' reclama contra ella ya está cubierto: no se lista
            Dim du As DatosUnion = Nothing
            datos.TryGetValue(kUnion, du)
            ' Whatever the client claims against a substituted weld is already covered, so it
            ' is not listed.
            If du IsNot Nothing AndAlso du.Sustituida Then Continue For
            Dim est As EstadoUnion = Nothing
            If Not estados.TryGetValue(k, est) Then est = Nothing
            Dim estado = If(est IsNot Nothing, est.Estado, EstadoSinRequerido)
            Dim motivo = ResolverMotivo(du, est, datos, kUnion)
            ' Only pending or in-remittance counts as a match. Released or reported tests give
            ' "NO" with an empty motive, and the status line counts those as already resolved.
            Dim coincide = If(estado = "PENDIENTE" OrElse estado = "EN REMESA", "SI", "NO")
            ' Values are positional. They must follow ColumnasCliente (20) and then
            ' ColumnasNuestras (10) in exactly that order, 30 in all.
            dt.Rows.Add(f.SlNo, f.Prioridad, f.Testpack, f.Isometrico, f.Revision, f.ClaseServicio,
                        f.Spool, f.Weld, f.WeldPoint, f.TipoUnion, f.CategoriaUnion, f.Soldador,
                        f.FechaSoldadura, f.Material, f.Diametro, f.Espesor, f.NdeReqd, f.FechaSeleccion,
                        f.DiasSoldada, f.DiasSolicitada,
                        OrigenCliente, If(du IsNot Nothing, du.CampoTaller, ""),
                        If(du IsNot Nothing, du.Diametro, ""), If(du IsNot Nothing, du.Especificacion, ""),
                        If(du IsNot Nothing, du.TipoUnion, ""), estado,
                        If(est IsNot Nothing, est.Remesa, ""), If(est IsNot Nothing, est.Informe, ""),
                        motivo, coincide)
        Next

        ' Lo nuestro que el cliente no reclama: juntas que tenemos pendientes y que su fichero
        ' no trae. Van al final del mismo listado.
        For Each par In estados
            ' The key includes the NDE. So if the client claims RT on a weld where we have UT
            ' pending, the UT still shows here as one the client does not claim.
            If Not claves.Contains(par.Key) Then
                Dim e = par.Value
                ' Only live required tests are listed. Released ones, or ones with a report,
                ' are of no interest if the client does not claim them.
                If e.Estado = "PENDIENTE" OrElse e.Estado = "EN REMESA" Then
                    Dim duNuestro As DatosUnion = Nothing
                    datos.TryGetValue(ClaveUnion(e.Iso, e.Spool, e.Weld), duNuestro)
                    If duNuestro IsNot Nothing AndAlso duNuestro.Sustituida Then Continue For
                    ' Client columns left unset stay DBNull, and they export as empty fields.
                    Dim fila = dt.NewRow()
                    fila("Testpack") = e.Testpack
                    fila("Iso Number") = e.Iso
                    fila("Spool No") = e.Spool
                    fila("Weld No.") = e.Weld
                    fila("NDE Reqd") = e.Nde
                    fila("ND Origen") = OrigenNuestro
                    If duNuestro IsNot Nothing Then
                        fila("ND Campo/Taller") = duNuestro.CampoTaller
                        fila("ND Diametro") = duNuestro.Diametro
                        fila("ND Especificacion") = duNuestro.Especificacion
                        fila("ND Tipo union") = duNuestro.TipoUnion
                    End If
                    fila("ND Estado") = e.Estado
                    fila("ND Remesa") = e.Remesa
                    fila("ND Informe") = e.Informe
                    fila("ND Motivo") = MotivoSoloNuestro
                    fila("Coincide") = "NO"
                    dt.Rows.Add(fila)
                End If
            End If
        Next

        Return dt
    End Function

    ''' <summary>La causa por la que nuestro sistema no coincide con la del cliente, en el
    ''' caso de una unión del fichero que nosotros no tenemos con ese requerido.</summary>
    Private Shared Function ResolverMotivo(du As DatosUnion, est As EstadoUnion,
                                           datos As Dictionary(Of String, DatosUnion),
                                           kUnion As String) As String
        ' The order of the checks decides the motive. A live required test for this NDE means
        ' no motive. After that come, in turn, a weld missing from the map, a weld type with
        ' no NDE, other NDE types required, and finally sampling.
        If est IsNot Nothing Then Return MotivoOk
        If du Is Nothing Then Return MotivoNoEnWm
        If Not du.TipoLlevaEnd Then Return MotivoTipoSinEnd
        If du.RequeridosVivos > 0 Then Return MotivoOtroEnd
        Return MotivoFueraMuestreo
    End Function

    ''' <summary>
    ''' For example, (" 1234-a ", "S1", "w3", "rt") gives "1234-A|S1|W3|RT". Both dictionaries
    ''' and the claimed set are built with it.
    ''' </summary>
    Private Shared Function Clave(iso As String, spool As String, weld As String, nde As String) As String
        Return ((If(iso, "")).Trim & "|" & (If(spool, "")).Trim & "|" & (If(weld, "")).Trim &
                "|" & (If(nde, "")).Trim).ToUpperInvariant()
    End Function

    ''' <summary>La clave de la unión sin el END.</summary>
    Private Shared Function ClaveUnion(iso As String, spool As String, weld As String) As String
        ' This must normalise exactly as Clave does, or the DatosUnion lookups miss.
        Return ((If(iso, "")).Trim & "|" & (If(spool, "")).Trim & "|" & (If(weld, "")).Trim).ToUpperInvariant()
    End Function

    ''' <summary>Datos de cada soldadura en JalnoVio de los isométricos dados, por isométrico,
    ''' spool y número de unión.</summary>
    Private Shared Function CargarDatosUnion(idAsunto As Integer, isos As List(Of String)) As Dictionary(Of String, DatosUnion)
        Dim datos As New Dictionary(Of String, DatosUnion)(StringComparer.OrdinalIgnoreCase)
        If isos Is Nothing OrElse isos.Count = 0 Then Return datos

        Dim sql As New StringBuilder()
        sql.AppendLine("SELECT CONVERT(iso.cod_isometrico USING latin1) AS iso,")
        sql.AppendLine("       CONVERT(IFNULL(t.cod_tramo,'') USING latin1) AS spool,")
        sql.AppendLine("       CONVERT(u.cod_union USING latin1) AS weld,")
        ' This drops trailing zeros and then a trailing dot from the decimal text, so 8.50
        ' becomes "8.5" and 8.00 becomes "8". That lets it compare cleanly with the client's
        ' Size.
        sql.AppendLine("       IFNULL(TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM CAST(dia.diametro_centesimal AS CHAR))), '') AS diam,")
        sql.AppendLine("       CONVERT(IFNULL(esp.cod_especificacion,'') USING latin1) AS especificacion,")
        sql.AppendLine("       CONVERT(IFNULL(tu.tipo_union,'') USING latin1) AS tipo_union,")
        sql.AppendLine("       " & PorcentajeEndLiberacionConsultas.SqlExprCampoTaller(idAsunto, "ub") & " AS campo_taller,")
        ' MySQL returns the boolean as 1 or 0, and it is read back with Convert.ToInt32.
        sql.AppendLine("       (IFNULL(tu.cuenta_soldadas,0) = 1 OR IFNULL(tu.cuenta_soportes,0) = 1) AS lleva_end,")
        ' This counts live required tests of any NDE type for the weld, whatever their state.
        ' It is only used to tell "SIN REQUERIDO DE ESE END" apart from "FUERA DE MUESTREO".
        sql.AppendLine("       (SELECT COUNT(*) FROM gstpr_wm_end_requeridos rqv")
        sql.AppendLine("         WHERE rqv.id_union = u.id_union AND rqv.f_eliminar IS NULL) AS req_vivos,")
        ' ¿la weld ya no existe y la han sustituido por CWR, C ó R?
        sql.AppendLine("       EXISTS (SELECT 1 FROM gstpr_wm_uniones us")
        sql.AppendLine("                WHERE us.id_isometrico = u.id_isometrico AND us.f_eliminar IS NULL")
        sql.AppendLine("                  AND IFNULL(us.f_anular,0) = 0")
        ' The weld counts as substituted if the same isometric has another live, non-cancelled
        ' weld whose code is this code plus CWR, C or R and digits. For example, weld "12" is
        ' replaced by "12R1" or "12CWR2", but not by "120R1".
        sql.AppendLine("                  AND TRIM(us.cod_union) REGEXP CONCAT('^', TRIM(u.cod_union), '(CWR|C|R)[0-9]+$')")
        sql.AppendLine("               ) AS sustituida")
        sql.AppendLine("FROM gstpr_wm_uniones u")
        sql.AppendLine("INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico")
        sql.AppendLine("       AND iso.f_eliminar IS NULL AND iso.id_asunto = @a")
        sql.AppendLine("LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo AND t.f_eliminar IS NULL")
        sql.AppendLine("LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g")
        sql.AppendLine("       ON g.id_union = u.id_union AND g.f_eliminar IS NULL")
        sql.AppendLine("LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union")
        sql.AppendLine("LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro")
        sql.AppendLine("LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion")
        sql.AppendLine("LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo")
        sql.AppendLine("WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular,0) = 0")
        ' The number of isometrics varies, so the list goes in as escaped literals. Both sides
        ' are compared as latin1.
        sql.AppendLine("  AND CONVERT(iso.cod_isometrico USING latin1) IN (" & ListaLiteral(isos) & ")")

        ' CerrarConexion runs in Finally, so the connection is closed even when the query
        ' throws.
        Dim cnx As New Conexion(Nothing)
        Try
            cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(sql.ToString, cnx.conexion)
                ' This allows five minutes for large jobs with many isometrics.
                cmd.CommandTimeout = 300
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim kUnion = ClaveUnion(
                            Convert.ToString(rd("iso")), Convert.ToString(rd("spool")),
                            Convert.ToString(rd("weld")))
                        ' If two rows give the same key, the last one read wins.
                        datos(kUnion) = New DatosUnion With {
                            .Diametro = Convert.ToString(rd("diam")).Trim,
                            .Especificacion = Convert.ToString(rd("especificacion")).Trim,
                            .TipoUnion = Convert.ToString(rd("tipo_union")).Trim,
                            .CampoTaller = Convert.ToString(rd("campo_taller")).Trim,
                            .TipoLlevaEnd = Convert.ToInt32(rd("lleva_end")) = 1,
                            .RequeridosVivos = Convert.ToInt32(rd("req_vivos")),
                            .Sustituida = Convert.ToInt32(rd("sustituida")) = 1}
                    End While
                End Using
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
        Return datos
    End Function

    ''' <summary>Estado de cada NDE requerido de nuestro lado, cruzando el requerido con las
    ''' tablas de remesa e informe.</summary>
    Private Shared Function CargarEstados(idAsunto As Integer, filas As List(Of NdeFieldOutstandingFichero.FilaOutstanding)) As Dictionary(Of String, EstadoUnion)
        Dim estados As New Dictionary(Of String, EstadoUnion)(StringComparer.OrdinalIgnoreCase)
        Dim isos = (From f In filas Select f.Isometrico.Trim()).Where(Function(s) s.Length > 0).
                                 Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        If isos.Count = 0 Then Return estados

        Dim sql As New StringBuilder()
        sql.AppendLine("SELECT CONVERT(iso.cod_isometrico USING latin1) AS iso,")
        sql.AppendLine("       CONVERT(IFNULL(t.cod_tramo,'') USING latin1) AS spool,")
        sql.AppendLine("       CONVERT(u.cod_union USING latin1) AS weld,")
        ' The abbreviation is preferred, with the NDE code as fallback. The client's "NDE
        ' Reqd" must match this text, or the key finds nothing and the row gets a motive.
        sql.AppendLine("       CONVERT(IFNULL(NULLIF(TRIM(en.abreviatura),''), en.cod_end) USING latin1) AS nde,")
        sql.AppendLine("       CONVERT(IFNULL(NULLIF(TRIM(c.nomenclatura),''), IFNULL(c.cod_circuito,'')) USING latin1) AS testpack,")
        ' El estado del requerido: liberado, o con informe, o en remesa. Si no está
        ' ni liberado ni en remesa se da por pendiente.
        sql.AppendLine("       CASE")
        ' The CASE order sets precedence: released beats having a report, which beats being in
        ' a remittance. A required test with none of these counts as pending.
        sql.AppendLine("         WHEN IFNULL(rq.liberado,0) = 1 THEN 'LIBERADO'")
        sql.AppendLine("         WHEN MAX(inf.id_end_informe) IS NOT NULL THEN 'CON INFORME'")
        sql.AppendLine("         WHEN MAX(ri.id_end_remesa) IS NOT NULL THEN 'EN REMESA'")
        sql.AppendLine("         ELSE 'PENDIENTE' END AS estado,")
        sql.AppendLine("       IFNULL(GROUP_CONCAT(DISTINCT CONVERT(rem.cod_end_remesa USING latin1) ORDER BY rem.cod_end_remesa SEPARATOR ', '),'') AS remesa,")
        sql.AppendLine("       IFNULL(GROUP_CONCAT(DISTINCT CONVERT(inf.cod_end_informe USING latin1) ORDER BY inf.cod_end_informe SEPARATOR ', '),'') AS informe")
        sql.AppendLine("FROM gstpr_wm_end_requeridos rq")
        sql.AppendLine("INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end AND en.f_eliminar IS NULL")
        sql.AppendLine("INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL")
        sql.AppendLine("INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico")
        sql.AppendLine("       AND iso.f_eliminar IS NULL AND iso.id_asunto = @a")
        sql.AppendLine("LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo AND t.f_eliminar IS NULL")
        sql.AppendLine("LEFT JOIN gstpr_wm_circuitos c ON c.id_circuito = t.id_circuito AND c.f_eliminar IS NULL")
        sql.AppendLine("LEFT JOIN gstpr_wm_end_requeridos_r_i ri")
        sql.AppendLine("       ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL")
        sql.AppendLine("LEFT JOIN gstpr_wm_end_remesas rem")
        sql.AppendLine("       ON rem.id_end_remesa = ri.id_end_remesa AND rem.f_eliminar IS NULL")
        sql.AppendLine("LEFT JOIN gstpr_wm_end_informes inf")
        sql.AppendLine("       ON inf.id_end_informe = ri.id_end_informe AND inf.f_eliminar IS NULL")
        sql.AppendLine("WHERE rq.f_eliminar IS NULL")
        sql.AppendLine("  AND CONVERT(iso.cod_isometrico USING latin1) IN (" & ListaLiteral(isos) & ")")
        ' Grouping per required test lets MAX and GROUP_CONCAT gather every remittance and
        ' report linked to it. It also means one key can come back more than once.
        sql.AppendLine("GROUP BY iso, spool, weld, nde, testpack, rq.id_end_requerido, rq.liberado")

        Dim cnx As New Conexion(Nothing)
        Try
            cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(sql.ToString, cnx.conexion)
                cmd.CommandTimeout = 300
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim k = Clave(
                            Convert.ToString(rd("iso")), Convert.ToString(rd("spool")),
                            Convert.ToString(rd("weld")), Convert.ToString(rd("nde")))
                        Dim estado As New EstadoUnion With {
                            .Estado = Convert.ToString(rd("estado")),
                            .Remesa = Convert.ToString(rd("remesa")),
                            .Informe = Convert.ToString(rd("informe")),
                            .Iso = Convert.ToString(rd("iso")),
                            .Spool = Convert.ToString(rd("spool")),
                            .Weld = Convert.ToString(rd("weld")),
                            .Nde = Convert.ToString(rd("nde")),
                            .Testpack = Convert.ToString(rd("testpack"))}
                        ' Si el mismo ensayo está dos veces en la unión nos quedamos con el más avanzado
                        Dim previo As EstadoUnion = Nothing
                        ' The query returns one row per required test, so one weld can have
                        ' the same test required twice under the same key. The more advanced
                        ' state wins, and on a tie the first row read is kept.
                        If Not estados.TryGetValue(k, previo) OrElse Rango(previo.Estado) < Rango(estado.Estado) Then
                            estados(k) = estado
                        End If
                    End While
                End Using
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
        Return estados
    End Function

    ''' <summary>
    ''' These texts must match the CASE in the query exactly. Any state not listed ranks 0, so
    ''' every known state replaces it.
    ''' </summary>
    Private Shared Function Rango(estado As String) As Integer
        Select Case estado
            Case "LIBERADO" : Return 4
            Case "CON INFORME" : Return 3
            Case "EN REMESA" : Return 2
            Case "PENDIENTE" : Return 1
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>Pasa una lista de textos a la parte derecha de un IN, ya escapados.</summary>
    Private Shared Function ListaLiteral(valores As List(Of String)) As String
        Return String.Join(", ", valores.Select(Function(v) importacion_datos_cliente.SqlLiteralLatin1(v)))
    End Function

#End Region

#Region "Filtro y pintado"

    ''' <summary>Texto del filtro vigente según las casillas marcadas.</summary>
    Private Function FiltroVigente() As String
        Dim partes As New List(Of String)
        If chkSoloDiscrepancias IsNot Nothing AndAlso chkSoloDiscrepancias.Checked Then
            partes.Add("Coincide = 'NO'")
        End If
        If chkIncluirSoloNuestras Is Nothing OrElse Not chkIncluirSoloNuestras.Checked Then
            ' Rows only we have stay hidden unless the box is ticked. With no conditions the
            ' filter is "", and all rows are shown.
            partes.Add("[ND Origen] <> '" & OrigenNuestro & "'")
        End If
        Return String.Join(" AND ", partes)
    End Function

    Private Sub AplicarFiltro()
        If _dt Is Nothing Then Return
        ' The grid is rebound to a new view each time, while _dt keeps every row for the
        ' counts and the export.
        Dim view As New DataView(_dt)
        view.RowFilter = FiltroVigente()
        grid.DataSource = view
    End Sub

    ''' <summary>Color de la fila: las coincidencias sin más no pintan; las discrepancias, por
    ''' niveles.</summary>
    Private Sub PintarFila(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' A negative index belongs to a header cell, which has no data row.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim fila = grid.Rows(e.RowIndex)
        Dim columna = grid.Columns(e.ColumnIndex).Name

        ' lo que está en las dos columnas del par y difiere se pinta aparte
        For Each par In ParesComparados
            ' A difference in a compared pair wins over the row colour, because of the Return.
            ' An empty side on either column does not count as a difference.
            If columna = par(0) OrElse columna = par(1) Then
                If grid.Columns.Contains(par(0)) AndAlso grid.Columns.Contains(par(1)) Then
                    Dim cliente = TextoCelda(fila, par(0))
                    Dim nuestro = TextoCelda(fila, par(1))
                    If cliente <> "" AndAlso nuestro <> "" AndAlso Not MismoValor(cliente, nuestro) Then
                        e.CellStyle.BackColor = Color.FromArgb(255, 230, 190)
                        e.CellStyle.ForeColor = Color.FromArgb(120, 60, 0)
                        Return
                    End If
                End If
            End If
        Next

        Dim origen = TextoCelda(fila, "ND Origen")
        ' Rows only we have are always blue, whatever their state.
        If origen = OrigenNuestro Then
            e.CellStyle.BackColor = Color.FromArgb(222, 236, 255)
            Return
        End If

        ' Red marks a weld the client still claims that is released or reported on our side.
        ' Grey marks one with no required test. Pending and in-remittance rows keep the grid
        ' style.
        Select Case TextoCelda(fila, "ND Estado")
            Case "LIBERADO", "CON INFORME"
                e.CellStyle.BackColor = Color.FromArgb(255, 226, 226)
            Case EstadoSinRequerido
                e.CellStyle.BackColor = Color.FromArgb(235, 235, 235)
        End Select
    End Sub

    Private Shared Function TextoCelda(fila As DataGridViewRow, columna As String) As String
        ' A missing column or an empty cell gives "", which the callers treat as no data.
        If fila Is Nothing OrElse Not fila.DataGridView.Columns.Contains(columna) Then Return ""
        Dim valor = fila.Cells(columna).Value
        If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
        Return Convert.ToString(valor).Trim()
    End Function

    ''' <summary>Compara dos datos que deberían ser la misma cosa sin dar por diferentes un
    ''' 8 con un 8,0: lo numérico se trata como número y el resto se compara sin
    ''' espacios ni mayúsculas.</summary>
    Private Shared Function MismoValor(a As String, b As String) As Boolean
        Dim na As Double, nb As Double
        ' A comma is read as a decimal point before parsing, so "8,0" and "8" compare equal
        ' with a tolerance of 0.001. Text that is not numeric is compared ignoring spaces and
        ' case, so "B W" equals "bw".
        If Double.TryParse(a.Replace(","c, "."c), Globalization.NumberStyles.Any,
                           Globalization.CultureInfo.InvariantCulture, na) AndAlso
           Double.TryParse(b.Replace(","c, "."c), Globalization.NumberStyles.Any,
                           Globalization.CultureInfo.InvariantCulture, nb) Then
            Return Math.Abs(na - nb) < 0.001
        End If
        Return String.Equals(a.Replace(" ", ""), b.Replace(" ", ""),
                             StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Lleva la explicación de la causa al tooltip de la celda del motivo.</summary>
    Private Sub PonerTooltipMotivo(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        If grid.Columns(e.ColumnIndex).Name <> "ND Motivo" Then Return
        Dim motivo = TextoCelda(grid.Rows(e.RowIndex), "ND Motivo")
        Dim explicacion As String = Nothing
        ' An empty motive, meaning a match, gets no tooltip.
        If motivo <> "" AndAlso ExplicacionMotivo.TryGetValue(motivo, explicacion) Then
            grid.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = explicacion
        End If
    End Sub

#End Region

    ''' <summary>Deja la tabla ya cotejada, con el filtro vigente, en un CSV.</summary>
    Private Sub OnExportar(sender As Object, e As EventArgs)
        If _dt Is Nothing OrElse _dt.Rows.Count = 0 Then Return
        Using dlg As New SaveFileDialog()
            dlg.Filter = "CSV (*.csv)|*.csv"
            dlg.FileName = "outstanding_nde_comparado_" & DateTime.Today.ToString("yyyyMMdd",
                            Globalization.CultureInfo.InvariantCulture) & ".csv"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim sb As New StringBuilder()
            ' The header and the fields follow the DataTable column order, not the grid's.
            ' Rows use the same filter as the screen, in table order.
            sb.AppendLine(String.Join(";", _dt.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)))
            Dim view As New DataView(_dt)
            view.RowFilter = FiltroVigente()
            For Each row As DataRowView In view
                sb.AppendLine(String.Join(";", _dt.Columns.Cast(Of DataColumn)().Select(
                    Function(c) Convert.ToString(row(c.ColumnName)).Replace(";", ","))))
            Next
            ' Encoding.UTF8 writes a byte order mark, so Excel recognises accented text.
            IO.File.WriteAllText(dlg.FileName, sb.ToString(), System.Text.Encoding.UTF8)
            MessageBox.Show(Me, "Exportado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    ''' <summary>Estado de un NDE requerido en nuestro lado.</summary>
    Private Class EstadoUnion
        Public Property Estado As String = ""
        Public Property Remesa As String = ""
        Public Property Informe As String = ""
        Public Property Iso As String = ""
        Public Property Spool As String = ""
        Public Property Weld As String = ""
        Public Property Nde As String = ""
        Public Property Testpack As String = ""
    End Class

    ''' <summary>Datos de la soldadura en JalnoVio, por isométrico, spool y número de unión.</summary>
    Private Class DatosUnion
        Public Property Diametro As String = ""
        Public Property Especificacion As String = ""
        Public Property TipoUnion As String = ""
        Public Property CampoTaller As String = ""
        ''' <summary>Verdadero si la weld ya no existe y la han sustituido por una CWR, C ó R:
        ''' lo que el cliente reclama contra ella ya está cubierto.</summary>
        Public Property Sustituida As Boolean

        ''' <summary>Verdadero si el tipo de unión cuenta como soldada o como soporte, es decir,
        ''' si lleva END.</summary>
        Public Property TipoLlevaEnd As Boolean

        ''' <summary>Número de NDE requeridos vivos de la unión, de cualquier tipo.</summary>
        Public Property RequeridosVivos As Integer
    End Class

End Class
