' Windows Forms screen that lets the user pick one certification of the current contract and shows
' its data and revisions. On Load it works out the contract folder and fills two button grids, one
' for units and one for chapters, from queries. It also sets up month autocomplete, then calls
' cargar_certificacion. That method fills the certification list, wires the text box events and
' puts the newest entry in tb_certificaciones. The resulting TextChanged runs
' seleccionar_certificacion, which fills the fields and rebuilds the revision buttons, then
' selects the last one. Every query uses id_asunto_, _auth_id and id_cliente_, which only the
' three-argument constructor sets.
Imports System.IO
Imports NPOI.POIFS.Crypt.Dsig
Imports NPOI.XSSF.Streaming.Values
Imports WFWDocum
Partial Public Class Certificacion_origen_2
    Inherits System.Windows.Forms.Form

    Public WithEvents bt_eventos As Button

    Dim IDs_contrato As String
    Dim _ruta As String = ""
    Dim activar_guardar As Boolean = False
    Dim vista As Boolean = False

    Private cargando As Boolean = False
    ''' <summary>
    ''' Read by TextBox_EnterPressed; a text box with no entry in this map is ignored when Enter is
    ''' pressed.
    ''' </summary>
    Private ReadOnly TextBoxEnterActions As New Dictionary(Of TextBox, Action)
    ''' <summary>
    ''' Read by ListBox_leavePressed; a list box with no entry is ignored when it loses focus.
    ''' </summary>
    Private ReadOnly ListBoxLeaveActions As New Dictionary(Of ListBox, Action)

    ''' <summary>
    ''' Only builds the designer controls; the ids that Load puts in its queries are set by the
    ''' other constructor.
    ''' </summary>
    Public Sub New()
        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Public Sub New(asunto As String, auth_id As String, id_cliente As String)

        ' Llamada necesaria para el diseñador.


        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        InitializeComponent()
        ' Stored after InitializeComponent so they are ready before Load, which uses them in every
        ' query and helper it builds.
        id_asunto_ = asunto
        _auth_id = auth_id
        id_cliente_ = id_cliente

    End Sub
    ''' <summary>
    ''' Each call adds another KeyDown handler, so registering the same box twice runs accion twice
    ''' per Enter.
    ''' </summary>
    Sub RegistrarTextBox(tb As TextBox, accion As Action(Of Object, EventArgs))
        ' Traducimos el Action a un Action(Of Object, KeyEventArgs)
        AddHandler tb.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                   If e.KeyCode = Keys.Enter Then
                                       ' Suppressing the key stops the text box from also handling
                                       ' the Enter keystroke after accion runs.
                                       e.SuppressKeyPress = True
                                       accion.Invoke(sender, e)
                                   End If
                               End Sub
    End Sub
    ' Método que se activa al presionar Enter
    Private Sub TextBox_EnterPressed(sender As Object, e As KeyEventArgs)
        ' Works like RegistrarTextBox, except the action comes from TextBoxEnterActions instead of
        ' a parameter.
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            Dim tb As TextBox = DirectCast(sender, TextBox)

            If TextBoxEnterActions.ContainsKey(tb) Then
                TextBoxEnterActions(tb).Invoke()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Every Leave event is passed straight to accion with its original sender and arguments.
    ''' </summary>
    Sub RegistrarListBox_leave(lbx As ListBox, accion As Action(Of Object, EventArgs))
        AddHandler lbx.Leave, Sub(sender As Object, e As EventArgs)
                                  accion.Invoke(sender, e)
                              End Sub
    End Sub
    Private Sub ListBox_leavePressed(sender As Object, e As EventArgs)
        Dim lbx As ListBox = DirectCast(sender, ListBox)
        If ListBoxLeaveActions.ContainsKey(lbx) Then
            ListBoxLeaveActions(lbx).Invoke()
        End If
    End Sub
    Private Sub Certificacion_origen_2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim fc As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim fc_tlp As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        ' The base folder is created first, then the contract subfolder below it.
        _ruta = crear_directorio("C:\Solvirel_dodom\Certificaciones\")
        ' The contract code comes from the database using id_asunto_; it becomes the name of the
        ' subfolder.
        Dim numero_contrato As String = fc.Consulta_string("SELECT cod_contrato FROM DodoM_contrato_cliente WHERE id_asunto = " & id_asunto_, "cod_contrato")
        ' Slashes in the contract code become underscores so the code forms one folder name, not a
        ' nested path. For example, "12/2023" gives the folder "12_2023".
        _ruta = crear_directorio("C:\Solvirel_dodom\Certificaciones\" & numero_contrato.Replace("/", "_") & "\")
        Dim tabla_consulta As String = ""
        Dim titulo_label As String = ""

        'NOTA a myself, procurar ejecutar los procesos here solamente porque en el evento click estos procesos se ejecutan
        'multiples veces y generan lentitud en la aplicación

        '---datos complementarios---
        Dim teclado_sin_comas As String = ""
        '---unidades del contrato---
        Dim tlp_unidades_contrato As New TableLayoutPanel
        tabla_consulta = fc.texto_consulta_unidad(id_asunto_, 0)
        ' The same query text is passed both as the data query and as the keyboard query for the
        ' grid.
        teclado_sin_comas = fc.texto_consulta_unidad(id_asunto_, 0)
        ' The unit buttons get seleccionar_boton_unico_tlp_gpt under "Click1" and a lambda calling
        ' cargar_datos_proyecto under "Click". The chapter grid below gets only the "Click1"
        ' handler.
        tlp_unidades_contrato = fc_tlp.generar_tlp_completo_sin_acciones_gpt("", 1, 11, 1, tabla_consulta, 1, "tlp_unidad", 30, 16, teclado_sin_comas, New Dictionary(Of String, [Delegate]) From {
            {"Click1", New EventHandler(AddressOf fc.seleccionar_boton_unico_tlp_gpt)},
            {"Click", New EventHandler(Sub()
                                           cargar_datos_proyecto()
                                       End Sub)}
        })
        gb_unidad_contrato.Controls.Add(tlp_unidades_contrato)

        '--capitulos---
        Dim tlp_capitulos As New TableLayoutPanel
        tabla_consulta = fc.texto_consulta_capitulos(id_asunto_)
        teclado_sin_comas = fc.texto_consulta_capitulos(id_asunto_)
        tlp_capitulos = fc_tlp.generar_tlp_completo_sin_acciones_gpt("", 1, 11, 1, tabla_consulta, 1, "tlp_capitulos", 30, 16, teclado_sin_comas, New Dictionary(Of String, [Delegate]) From {
            {"Click1", New EventHandler(AddressOf fc.seleccionar_boton_unico_tlp_gpt)}
        })
        gb_capitulos.Controls.Add(tlp_capitulos)

        ' Crear el AutoCompleteStringCollection y añadir los meses
        Dim meses As String() = {"enero", "febrero", "marzo", "abril", "mayo", "junio", "julio",
                         "agosto", "septiembre", "octubre", "noviembre", "diciembre"}

        ' Configurar TextBox para autocompletar
        tb_mes.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        tb_mes.AutoCompleteSource = AutoCompleteSource.CustomSource
        ' Suggestions match the names MonthName gives under a Spanish culture, so both paths write
        ' the same words into tb_mes.
        tb_mes.AutoCompleteCustomSource.AddRange(meses)

        ' Clicking the empty area of either group box runs its clearing routine.
        AddHandler gb_unidad_contrato.Click, Sub() limpiar_unidades()
        AddHandler gb_capitulos.Click, Sub() limpiar_capitulos()

        ' Later code that sets dtp_f_cierre.Value also rewrites tb_mes through this handler.
        AddHandler dtp_f_cierre.ValueChanged, AddressOf mes_certificacion

        ' Runs last, after the date handler is wired. In seleccionar_certificacion, setting
        ' dtp_f_cierre first writes the month name, then tb_mes.Text = periodo overwrites it, so
        ' the stored period wins.
        cargar_certificacion()


    End Sub
    ' Función que verifica si un directorio existe, y lo crea en caso de que no
    Private Function crear_directorio(ruta As String) As String
        ' Verifica si el directorio existe
        If Not System.IO.Directory.Exists(ruta) Then
            ' Si no existe, lo crea
            System.IO.Directory.CreateDirectory(ruta)
        End If
        ' The base path passed in already ends in a backslash, so the returned string ends with
        ' two.
        Return ruta & "\"
    End Function
    Private Sub mes_certificacion(sender As Object, e As EventArgs)
        ' Obtén el mes en formato numérico (1-12)
        Dim dtp As New DateTimePicker
        dtp = sender
        ' MonthName turns the month number into its name in the current culture. For example, a
        ' date in March gives month 3, which becomes "marzo" under Spanish settings.
        Dim numeroMes As String = MonthName(Month(dtp.Value))
        tb_mes.Text = numeroMes
    End Sub
    Private Sub cargar_certificacion()
        Dim fc As New Funciones(id_asunto_, _auth_id, id_cliente_)

        Dim id_contrato_cliente As Integer = fc.Consulta_string("SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = " & id_asunto_ & ";", "id_contrato_cliente")
        Dim nombre_corto As String = fc.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & id_asunto_, "asunto")
        ' Backslashes and single quotes in the project name are escaped so it can sit inside a SQL
        ' string literal. Rows are ordered by numero descending, so the first entry is the newest
        ' certification.
        todos_certificaciones = fc.consulta_lista_string("SELECT id_certificacion as id, CONCAT('" & nombre_corto.Replace("\", "\\").Replace("'", "''") & "',' CERT ',numero) as cod 
FROM DodoM_certificacion_a_origen WHERE f_eliminar IS NULL AND id_contrato_cliente IN (SELECT id_contrato_cliente FROM DodoM_contrato_cliente 
WHERE id_asunto = " & id_asunto_ & ") ORDER BY numero DESC;")
        ' The list and the handlers below connect tb_certificaciones and lbx_certificaciones to
        ' this Empleado instance for autocomplete.
        Dim empleado As New Empleado(_auth_id, todos_certificaciones, Now.ToShortDateString())
        'referenciamos los input a la clase empleado para realizar las funciones "autocomplete", "revertir" y "guardar"
        AddHandler tb_certificaciones.TextChanged, AddressOf empleado.tb_TextChanged
        AddHandler tb_certificaciones.Click, AddressOf empleado.input_Click
        AddHandler tb_certificaciones.GotFocus, AddressOf empleado.input_Click
        AddHandler lbx_certificaciones.KeyUp, AddressOf empleado.lista_autocomplete_KeyUp
        AddHandler tb_certificaciones.LostFocus, AddressOf seleccionar_certificacion
        ' seleccionar_certificacion is wired to both LostFocus and TextChanged, so it runs on
        ' every keystroke. It returns early unless the text looks like a finished entry.
        AddHandler tb_certificaciones.TextChanged, AddressOf seleccionar_certificacion

        ' Only the first item is used. Assigning it raises TextChanged and loads that
        ' certification. With an empty list the text box keeps its current text.
        For Each Item_proyecto As String In todos_certificaciones
            tb_certificaciones.Text = Item_proyecto
            Exit Sub
        Next
    End Sub
    Private Sub seleccionar_certificacion(sender As Object, e As EventArgs)
        Dim fc As New Funciones(id_asunto_, _auth_id, id_cliente_)

        Dim tb As New TextBox
        Dim lbx As New ListBox
        Dim id_certificacion As Integer = -1

        If TypeOf sender Is TextBox Then
            tb = CType(sender, TextBox)
            ' Text such as "(12) OBRA CERT 3" passes on to id_dato, while partly typed text such
            ' as "OBRA" stops here.
            If tb.Text.Contains("(") = False Or tb.Text.Contains(") ") = False Then Exit Sub
            id_certificacion = fc.id_dato(tb.Text)
        ElseIf TypeOf sender Is ListBox Then
            lbx = CType(sender, ListBox)

        End If
        Dim cert_datos As New DataTable
        ' Each certification is grouped to one row carrying its highest revision number, and LIMIT
        ' 1 keeps a single row.
        cert_datos = fc.Consulta_datatable("SELECT o.id_certificacion, r.id_cert_revision, o.numero as certificacion, d.cod_cliente,
        max(r.numero) as revision, e.cod_cert_tipo_estado as estado, a.asunto, d.f_certificacion, d.periodo, d.f_cierre, d.observaciones
		FROM DodoM_certificacion_revisiones as r 		
		LEFT JOIN DodoM_certificacion_a_origen o on o.id_certificacion=r.id_certificacion AND o.f_eliminar IS NULL
		JOIN DodoM_certificacion_datos d on d.id_certificacion=o.id_certificacion AND d.f_eliminar IS NULL
		LEFT JOIN DodoM_certificacion_estados t on t.id_cert_revision=r.id_cert_revision and t.f_eliminar IS NULL
		LEFT JOIN DodoM_certificacion_tipos_estados e on e.id_cert_tipo_estado=t.id_cert_tipo_estado
		LEFT JOIN DodoM_contrato_cliente c on c.id_contrato_cliente=o.id_contrato_cliente
		LEFT JOIN asuntos a on a.id_asunto=c.id_asunto
		WHERE o.id_certificacion = " & id_certificacion & " AND r.f_eliminar IS NULL GROUP BY o.id_certificacion LIMIT 1")
        Dim nombre_proyecto As String = ""
        Dim nummero_certificacion As String = ""
        Dim nummero_revison As String = ""
        Dim f_certificacion As String = ""
        Dim f_cierre As String = ""
        Dim periodo As String = ""
        Dim observaciones As String = ""
        Dim cod_cliente As String = ""
        ' With no row, the fields shown before are left unchanged.
        If cert_datos.Rows.Count = 0 Then
            MsgBox("No hay datos. Proceso cancelado")
            Exit Sub
        End If
        For Each dato_certificacion In cert_datos.Rows
            ' Only estado, observaciones, periodo and cod_cliente are checked for DBNull. The other
            ' columns are assigned directly and must not be NULL.
            nombre_proyecto = dato_certificacion("asunto")
            nummero_revison = dato_certificacion("revision")
            nummero_certificacion = dato_certificacion("certificacion")
            Dim estado As String = IIf(IsDBNull(dato_certificacion("estado")), "", dato_certificacion("estado"))
            f_certificacion = dato_certificacion("f_certificacion")
            f_cierre = dato_certificacion("f_cierre")
            observaciones = IIf(IsDBNull(dato_certificacion("observaciones")), "", dato_certificacion("observaciones"))
            periodo = IIf(IsDBNull(dato_certificacion("periodo")), "", dato_certificacion("periodo"))
            cod_cliente = IIf(IsDBNull(dato_certificacion("cod_cliente")), "", dato_certificacion("cod_cliente"))
        Next
        ' A single-digit number is padded, so "3" shows as "03", while "12" stays as it is.
        lb_certificacion.Text = nombre_proyecto & " CERTF " & nummero_certificacion.PadLeft(2, "0")
        lb_revison.Text = " REV. " & nummero_revison
        lb_estado_rev.ResetText()
        ' The string values are converted implicitly to the Date that DateTimePicker.Value needs.
        dtp_f_certif.Value = f_certificacion
        dtp_f_cierre.Value = f_cierre
        tb_mes.Text = periodo
        tb_observaciones.Text = observaciones
        tb_cod_cliente.Text = cod_cliente

        ' This looks up the previous certification (numero minus one) of the same contract whose
        ' revision has an estado with type 2 or 3. The text is built as "(id) name CERT n REV. r".
        ' For example, certification "3" finds certification 2.
        Dim texto_cert_menos1 As String = fc.Consulta_string("SELECT CONCAT('(', r.id_cert_revision, ') ','" & nombre_proyecto.Replace("\", "\\").Replace("'", "''") & "',' CERT ',c.numero, ' REV. ', r.numero) as cert_menos1 FROM DodoM_certificacion_revisiones as r 
JOIN DodoM_certificacion_a_origen as c on c.id_certificacion = r.id_certificacion AND c.f_eliminar IS NULL 
JOIN DodoM_certificacion_estados as e on e.id_cert_revision = r.id_cert_revision AND e.f_eliminar IS NULL 
AND e.id_cert_tipo_estado IN (2,3) WHERE r.f_eliminar IS NULL AND c.numero = " & nummero_certificacion - 1 & " AND c.id_contrato_cliente = (SELECT id_contrato_cliente FROM DodoM_certificacion_a_origen WHERE id_certificacion = " & id_certificacion & ");", "cert_menos1")
        ' For certification 1 there is no previous one to show, so the label is cleared even
        ' though the query has already run.
        If nummero_certificacion <> 1 Then
            lb_cert_menos1.Text = texto_cert_menos1
        Else
            lb_cert_menos1.ResetText()

        End If
        ' This runs after the labels are filled, so the revision grid always matches the
        ' certification just shown.
        rellenar_button_revisiones(id_certificacion)
    End Sub
    Private Sub rellenar_button_revisiones(id_certificacion As Integer)
        Dim fc As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim fc_tlp As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim tlp_seccion As New TableLayoutPanel
        ' Only the first TableLayoutPanel in gb_botones is removed and disposed, which keeps
        ' repeated selections from stacking grids.
        For Each tlp_actual In fc.ObtenerControles(Of TableLayoutPanel)(gb_botones)
            tlp_seccion = tlp_actual
            gb_botones.Controls.Remove(tlp_seccion)
            tlp_seccion.Dispose()
            Exit For
        Next
        'generar botones con las revisiones existentes
        Dim consulta_revisiones As String
        consulta_revisiones = "SELECT id_cert_revision as id, numero as cod FROM DodoM_certificacion_revisiones 
    WHERE f_eliminar IS NULL AND id_certificacion = " & id_certificacion & ";"
        Dim teclado As String = consulta_revisiones
        Dim manejadores As New Dictionary(Of String, [Delegate]) From {
    {"Click", New EventHandler(AddressOf seleccionar_revision)},
    {"Click1", New EventHandler(AddressOf fc.seleccionar_boton_unico_tlp_gpt)}
}

        ' Each revision button gets seleccionar_revision and the single-selection handler, with
        ' the revision number as its text and id_cert_revision as its id.
        tlp_seccion = fc_tlp.generar_tlp_completo_sin_acciones_gpt(
    "", 1, 11, 1,
    consulta_revisiones, 1,
    "tlp_revisiones", 30, 16,
    teclado, manejadores
)
        gb_botones.Controls.Add(tlp_seccion)
        Dim botonPresionado As Button = New Button()
        ' The loop keeps the last button in enumeration order. With no revisions, botonPresionado
        ' stays the new Button that was never added to the grid.
        For Each boton As Button In fc.ObtenerControles(Of Button)(tlp_seccion)
            botonPresionado = boton ' Guardar el botón presionado en la variable
        Next
        Dim e As MouseEventArgs
        ' A fake left click at (5,5) is built so the handlers can be called directly.
        e = New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)

        ' Simular el evento MouseDown
        fc.seleccionar_boton_unico_tlp_gpt(botonPresionado, e)
        seleccionar_revision(botonPresionado, e)

    End Sub


End Class
