' A form for choosing spools/tramos of one isometric and assigning them to one circuit, or
' removing them from it. On load it checks the circuit and isometric ids the caller set, titles
' the window from two lookups, and builds a grid of selectable buttons from the tramo query. Both
' action buttons read the chosen ids back from that grid and pass them to
' CircuitoSpoolAsignacion.AsignarCircuitoTramos. The public fields are read in Load, so they must
' be set before the form is shown.
Imports System.Globalization

Public Class Spools_circuito_prueba
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public _id_isometrico As Integer
    Public _id_circuito As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList

    Public formllamador As Form

    Private Sub Spools_circuito_prueba_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim fncx As New JalnoVio.Funciones(_asunto, _auth_id, _id_cliente)
        Dim fncx_crear As New JalnoVio.Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        ' An id of zero or less means nothing was chosen, so the form closes before any query runs
        ' or any grid is built.
        If _id_circuito <= 0 Then
            MsgBox("No ha seleccionado circuito. Proceso cancelado.")
            Me.Close()
            Exit Sub
        End If

        If _id_isometrico <= 0 Then
            MsgBox("No ha seleccionado isométrico. Proceso cancelado.")
            Me.Close()
            Exit Sub
        End If

        Dim cod_iso As String = fncx.Consulta_string("SELECT i.cod_isometrico FROM gstpr_wm_isometricos AS i WHERE id_isometrico = " & _id_isometrico, "cod_isometrico")
        Dim cod_circ As String = fncx.Consulta_string("SELECT CONCAT_WS(' / ', cod_circuito, nomenclatura) AS cod FROM gstpr_wm_circuitos WHERE id_circuito = " & _id_circuito, "cod")
        Me.Text = "Spools del isométrico " & cod_iso & " → circuito " & cod_circ

        Dim c_spools As String = fncx.texto_consulta_tramo(_id_isometrico)

        Dim gb_spools As GroupBox = fncx.crear_groupbox_generico("gb_spools", "Seleccionar spools/tramos", 1)

        ' The name "tlp_spools" must match the name ObtenerTramosSeleccionados searches for;
        ' otherwise no selection can be read back.
        Dim tlp_spools As TableLayoutPanel = fncx_crear.generar_tlp_completo_sin_acciones("1", 35, 11, 1, c_spools, 4, "tlp_spools", 30, 12, c_spools)

        gb_spools.Controls.Add(tlp_spools)

        ' The group box sits at cell (0,0) of the form's layout and spans 5 columns and 8 rows of
        ' it.
        tlp_spools_circuito_prueba.Controls.Add(gb_spools, 0, 0)
        tlp_spools_circuito_prueba.SetColumnSpan(gb_spools, 5)
        tlp_spools_circuito_prueba.SetRowSpan(gb_spools, 8)
    End Sub

    ''' <summary>
    ''' Finds the spool grid by name and collects an id from each button whose Tag converts to 1,
    ''' taking the id from fncx.id_dato of the button text. If the grid isn't found, it returns an
    ''' empty list, which callers report as no selection.
    ''' </summary>
    Private Function ObtenerTramosSeleccionados() As List(Of Integer)
        Dim fncx As New JalnoVio.Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_spools As TableLayoutPanel = Nothing
        For Each ctrl As Control In fncx.ObtenerControles(Of TableLayoutPanel)(Me)
            If ctrl.Name = "tlp_spools" Then
                tlp_spools = DirectCast(ctrl, TableLayoutPanel)
                Exit For
            End If
        Next

        Dim ids As New List(Of Integer)()
        If tlp_spools Is Nothing Then
            Return ids
        End If

        For Each ctrl As Control In fncx.ObtenerControles(Of Button)(tlp_spools)
            If ctrl.Tag IsNot Nothing AndAlso Convert.ToInt32(ctrl.Tag) = 1 Then
                Dim id_tramo_tp As Integer
                ' Text that doesn't parse as an integer, or an id of zero or less, is skipped
                ' without an error.
                If Integer.TryParse(fncx.id_dato(ctrl.Text), NumberStyles.Integer, CultureInfo.InvariantCulture, id_tramo_tp) AndAlso id_tramo_tp > 0 Then
                    ids.Add(id_tramo_tp)
                End If
            End If
        Next

        Return ids
    End Function

    Private Sub bt_guardar_Click(sender As Object, e As EventArgs) Handles bt_guardar.Click
        Dim ids As List(Of Integer) = ObtenerTramosSeleccionados()
        If ids.Count = 0 Then
            MsgBox("No ha seleccionado ningún spool/tramo.")
            Exit Sub
        End If

        ' Ok and Fallos count per-tramo outcomes. With 3 ids, 2 Ok and 1 Fallos, the partial
        ' message shows and the form still closes. The form stays open only when Ok is 0.
        Dim resultado As CircuitoSpoolAsignacion.ResultadoAsignacionTramos = CircuitoSpoolAsignacion.AsignarCircuitoTramos(ids, _id_circuito, _auth_id, False)
        If resultado.Fallos = 0 AndAlso resultado.Ok > 0 Then
            MsgBox("Proceso realizado correctamente (" & resultado.Ok.ToString(CultureInfo.InvariantCulture) & " spool(s)).")
            Me.Close()
        ElseIf resultado.Ok > 0 Then
            MsgBox("Proceso parcial: " & resultado.Ok.ToString(CultureInfo.InvariantCulture) & " correcto(s), " & resultado.Fallos.ToString(CultureInfo.InvariantCulture) & " error(es).")
            Me.Close()
        Else
            MsgBox("Se ha producido un error. Proceso cancelado.")
        End If
    End Sub

    Private Sub bt_quitar_de_circ_Click(sender As Object, e As EventArgs) Handles bt_quitar_de_circ.Click
        Dim ids As List(Of Integer) = ObtenerTramosSeleccionados()
        If ids.Count = 0 Then
            MsgBox("No ha seleccionado ningún spool/tramo.")
            Exit Sub
        End If

        ' The same assignment call with circuit id 0 is how this button takes the tramos off their
        ' circuit. Results are handled as in bt_guardar_Click.
        Dim resultado As CircuitoSpoolAsignacion.ResultadoAsignacionTramos = CircuitoSpoolAsignacion.AsignarCircuitoTramos(ids, 0, _auth_id, False)
        If resultado.Fallos = 0 AndAlso resultado.Ok > 0 Then
            MsgBox("Circuito quitado de " & resultado.Ok.ToString(CultureInfo.InvariantCulture) & " spool(s).")
            Me.Close()
        ElseIf resultado.Ok > 0 Then
            MsgBox("Proceso parcial: " & resultado.Ok.ToString(CultureInfo.InvariantCulture) & " correcto(s), " & resultado.Fallos.ToString(CultureInfo.InvariantCulture) & " error(es).")
            Me.Close()
        Else
            MsgBox("Se ha producido un error. Proceso cancelado.")
        End If
    End Sub

    Private Sub bt_cancelar_Click(sender As Object, e As EventArgs) Handles bt_cancelar.Click
        Me.Close()
    End Sub
End Class
