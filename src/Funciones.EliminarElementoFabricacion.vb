' Soft-deletes production elements and supports the production and work-order forms by reading
' their controls and the database. eliminar climbs from a clicked button to its form, stamps
' f_eliminar on the element chosen by the group box Tag, records follow-up data for joints and
' circuits, and rebuilds the element panel. Other functions gather ids from buttons whose Tag is
' 1, build hashtable lists for joints or a fabrication order, and look up live characteristic rows
' through a table's auto-increment key. modificar_tag_orden_ot stores a SELECT in a button's Tag,
' and boton_opciones_MouseWheel runs such a Tag and steps the shared orden field through its
' results.
Imports Renci
Imports System.Runtime.Serialization.Formatters.Binary
Imports Renci.SshNet
Imports Renci.SshNet.Common
Imports Renci.SshNet.Sftp
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports Microsoft.Office.Interop
Imports System.Windows.Input
Imports System.IO.File
Imports System.Globalization
Imports DataGridViewAutoFilter
Imports System.Deployment.Application
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports ICSharpCode.SharpZipLib.Zip
Imports EWSoftware.PDI
Imports System.IO.Packaging

Partial Public Class Funciones
    ''' <summary>
    ''' The group box Tag picks the element: 1 isometric, 2 circuit, 3 joint, 9 section. Returns the
    ''' element id, read from the name of the TextBox beside the button. It returns 0 when there is
    ''' no text, when the user cancels, or when the Try block throws, because the function variable
    ''' is then never assigned.
    ''' </summary>
    Public Function eliminar(ByVal sender As Object, ByVal e As EventArgs) As Integer

        Dim boton_pulsado As New Button
        boton_pulsado = sender

        Dim mensaje As String = ""
        Dim id_contorl As Integer
        Dim cod As Integer
        Dim tipo_elemento As Integer
        Dim seccion As Integer

        Dim tlp_tipo_elemento As New TableLayoutPanel
        ' These assignments expect a fixed nesting: button in a TableLayoutPanel, inside another
        ' TableLayoutPanel, inside a GroupBox. A parent of another type makes the implicit
        ' conversion throw.
        tlp_tipo_elemento = boton_pulsado.Parent

        Dim tlp_principal = New TableLayoutPanel
        tlp_principal = tlp_tipo_elemento.Parent

        Dim gb_principal = New GroupBox
        gb_principal = tlp_principal.Parent

        Dim form As New Form
        form = gb_principal.FindForm

        Dim gb_produccion = New GroupBox

        ' The loop does not stop at the first match, so the last group box with this name is used.
        ' With none, gb_produccion stays a new empty box, and the tipo 3 and 9 scans below leave
        ' cod at 0.
        For Each oControl As Control In ObtenerControles(Of GroupBox)(form)
            If oControl.Name = "gb_Wproduccion" Then
                gb_produccion = oControl
            End If
        Next oControl

        Dim tb_texto_subasunto = New TextBox
        For Each oControl As Control In ObtenerControles(Of TextBox)(form)
            If oControl.Name = "tb_subasunto" Then
                tb_texto_subasunto = oControl
            End If
        Next oControl

        Dim numero_plano As Integer = id_dato(tb_texto_subasunto.Text)

        Dim tipo = gb_principal.Tag
        Dim tb_control = New TextBox

        ' tb_control ends up as the last TextBox in the row. With none, it keeps the new empty
        ' TextBox, so its Text is empty and the cancel message is shown.
        For Each oControl As Control In ObtenerControles(Of TextBox)(tlp_tipo_elemento)
            tb_control = oControl
        Next oControl

        Dim seleccion_color As Integer = -1

        If IsNothing(tb_control) Or tb_control.Text = "" Then

            MsgBox("no hay datos que procesar. Proceso cancelado")
        Else

            Dim texto = tb_control.Text
            seccion = _asunto
            ' The TextBox name must be a number. This conversion runs outside the Try below, so a
            ' non-numeric name throws to the caller.
            id_contorl = tb_control.Name
            Dim es_directo As Integer = 0
            Dim data As New DataTable
            Dim query As String = ""

            ' For isometrics and circuits, cod is the current asunto, which is later passed to
            ' rebuild the panel. Any tipo other than 1, 2, 3 or 9 leaves query and mensaje empty.
            If tipo = 1 Then
                query = "UPDATE gstpr_wm_isometricos SET f_eliminar = Now(), e_eliminar = " + _auth_id + " WHERE id_isometrico = " + id_contorl.ToString
                mensaje = "Se va a eliminar el isometrico " & texto & ". ¿Continuar?"
                cod = seccion

            ElseIf tipo = 2 Then
                query = "UPDATE gstpr_wm_circuitos SET f_eliminar = Now(), e_eliminar = " + _auth_id + " WHERE id_circuito = " + id_contorl.ToString
                mensaje = "Se va a eliminar el circuito " & texto & ". ¿Continuar?"
                cod = seccion
            ElseIf tipo = 3 Then
                ' Blocks are visited in the order ObtenerControles returns them. A Tag 2 block
                ' with text sets cod and es_directo 2, and the scan goes on. The first Tag 1 block
                ' ends the scan, and if it has text it overrides cod with es_directo 1. The inner
                ' Exit For leaves only the TextBox loop.
                For Each boton As Control In ObtenerControles(Of GroupBox)(gb_produccion)

                    If boton.Tag = 1 Then
                        For Each tb As Control In ObtenerControles(Of TextBox)(boton)

                            If tb.Text <> "" Then ' si el bloque tiene datos
                                ' cod comes from the TextBox name, so that name must be numeric.
                                cod = tb.Name
                                es_directo = 1
                                Exit For
                            End If
                        Next
                        Exit For
                    ElseIf boton.Tag = 2 Then
                        For Each tb As Control In ObtenerControles(Of TextBox)(boton)
                            If tb.Text <> "" Then ' si el bloque tiene datos
                                cod = tb.Name
                                es_directo = 2
                                Exit For
                            End If
                        Next
                    End If

                Next
                query = "UPDATE gstpr_wm_uniones SET f_eliminar = Now(), e_eliminar = " + _auth_id + " WHERE id_union = " + id_contorl.ToString
                mensaje = "Se va a eliminar la unión " & texto & ". ¿Continuar?"

            ElseIf tipo = 9 Then
                ' Only Tag 1 blocks count here, and the outer loop has no exit. The last Tag 1
                ' block with text therefore sets cod, and es_directo stays 0.
                For Each boton As Control In ObtenerControles(Of GroupBox)(gb_produccion)

                    If boton.Tag = 1 Then
                        For Each tb As Control In ObtenerControles(Of TextBox)(boton)

                            If tb.Text <> "" Then ' si el bloque tiene datos
                                cod = tb.Name

                                Exit For

                            End If

                        Next
                    End If

                Next
                query = "UPDATE gstpr_wm_tramos SET f_eliminar = Now(), e_eliminar = " + _auth_id + " WHERE id_tramo = " + id_contorl.ToString
                mensaje = "Se va a eliminar el tramo " & texto & ". ¿Continuar?"

            End If
            If MsgBox(mensaje, vbYesNo) = vbYes Then

                Try
                    ejecutar_update(query)

                    ' With an id of -1, the update and the panel rebuild still run, but no
                    ' history, lock, circuit or state record is written.
                    If id_contorl <> -1 Then

                        If tipo = 3 Then
                            Dim usr As String = _auth_id
                            WmUnionBajaHist.Registrar(Me, id_contorl, _auth_id, "ELIMINAR", "wm_produccion")
                            ' The id is formatted with the invariant culture, so the list holds
                            ' plain digits whatever the user's locale.
                            LorneRelWdumpUnionBloqueo.RegistrarBloqueosTrasEliminarUniones(_asunto, _auth_id, New List(Of String) From {id_contorl.ToString(Globalization.CultureInfo.InvariantCulture)}, Nothing)
                        End If
                        If tipo = 2 Then
                            CircuitoFaltasPredeterminadas.DarDeBajaEnCircuito(Me, id_contorl, CInt(_auth_id))
                        End If

                        ' This runs after the type-specific records, and for every element type.
                        wm_anadir_estado(tipo, tb_control.Name, 2, -1, -1, -1)

                    End If

                    ' The old panel is removed before the new one is built from tipo, cod and
                    ' es_directo. The header row is added after the Try, so it is added only when
                    ' every step here succeeds.
                    gb_principal.Controls.Remove(tlp_principal)
                    tlp_principal = crear_tlp_botones_elemento_genereal(tipo, cod, gb_principal, es_directo)
                    gb_principal.Controls.Add(tlp_principal)

                Catch ex As Exception

                    ' Err reflects the caught exception. The UPDATE may already have been written
                    ' while the panel was not rebuilt.
                    MsgBox("Error numero: " & Err.Number & Err.Description)
                    GoTo salir
                End Try


                ' The generic button row goes into cell (0,0) of the new panel and spans its four
                ' columns.
                tlp_tipo_elemento = crear_tlp_botones_genericos(tipo)
                tlp_principal.Controls.Add(tlp_tipo_elemento, 0, 0)
                tlp_principal.SetColumnSpan(tlp_tipo_elemento, 4)
            Else
                MsgBox("Proceso cancelado")

                GoTo salir

            End If
            eliminar = id_contorl
        End If
salir:
        Return eliminar
    End Function
    ''' <summary>
    ''' A Tag of 1 marks a selected button. The id is parsed from the button text by id_dato, and
    ''' the results are kept in control order, duplicates included.
    ''' </summary>
    Public Function bt_seleccionados(ByVal tlp As TableLayoutPanel) As List(Of String)
        Dim lista_seleccionados = New List(Of String)
        lista_seleccionados.Clear()

        For Each oControl As Control In ObtenerControles(Of Button)(tlp)

            Dim boton_actual As New Button
            boton_actual = oControl

            If boton_actual.Tag = 1 Then
                lista_seleccionados.Add(id_dato(boton_actual.Text))
            End If
        Next
        Return lista_seleccionados
    End Function

    ''' <summary>
    ''' First reads the table's auto-increment primary key column from information_schema in the
    ''' intranet schema. It then looks for a live row with matching campo_id and id_caracteristica.
    ''' Any non-empty key value gives True.
    ''' </summary>
    Public Function existe_caracteristica(ByVal tabla As String, ByVal campo_id As String, ByVal id As String, ByVal id_caracteristica As String, ByVal id_valor As String) As Boolean
        Dim resultado As Boolean = False
        Dim cod_tabla_especifico = Consulta_string("SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA='intranet' and COLUMN_KEY = 'PRI' AND EXTRA = 'auto_increment' AND TABLE_NAME = '" & tabla & "'", "COLUMN_NAME")
        Dim query As String = "SELECT " & cod_tabla_especifico & " FROM " & tabla & " WHERE f_eliminar IS NULL AND " & campo_id & " = " & id & " AND id_caracteristica = " & id_caracteristica

        If Consulta_string(query, cod_tabla_especifico) <> "" Then
            resultado = True
        End If
        Return resultado
    End Function
    ''' <summary>
    ''' Returns only the key column name. A caller can look it up once and pass it as cod_tabla to
    ''' existe_caracteristica_valor_id for several queries.
    ''' </summary>
    Public Function existe_caracteristica_valor_campo(ByVal tabla As String) As String
        Dim cod_tabla_especifico = Consulta_string("SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA='intranet' and COLUMN_KEY = 'PRI' AND EXTRA = 'auto_increment' AND TABLE_NAME = '" & tabla & "'", "COLUMN_NAME")

        Return cod_tabla_especifico
    End Function
    ''' <summary>
    ''' Returns the key value of the live matching row, as Consulta_string gives it, instead of a
    ''' Boolean.
    ''' </summary>
    Public Function existe_caracteristica_valor_id(ByVal tabla As String, ByVal campo_id As String, ByVal id As String, id_caracteristica As String, ByVal cod_tabla As String) As String
        Dim resultado As Boolean = False

        Dim query As String = "SELECT " & cod_tabla & " FROM " & tabla & " WHERE f_eliminar IS NULL AND " & campo_id & " = " & id & " AND id_caracteristica = " & id_caracteristica


        Return Consulta_string(query, cod_tabla)
    End Function


    ''' <summary>
    ''' Finds the open form named Produccion, then its gb_uniones group box, then tlp_uniones. If
    ''' the form is not open, the searches run over a new Form with no controls and the result is an
    ''' empty list.
    ''' </summary>
    Public Function uniones_fabricar() As List(Of Hashtable)

        Dim lista_id_uniones As New List(Of String)


        Dim gb_uniones_fabricar As New GroupBox

        Dim tlp_secuencia_fabricar As New TableLayoutPanel


        Dim form = New Form

        For Each formu As Form In Application.OpenForms
            If formu.Name = "Produccion" Then
                form = formu
                Exit For
            End If
        Next
        For Each oControl As Control In ObtenerControles(Of GroupBox)(form)
            If oControl.Name = "gb_uniones" Then
                gb_uniones_fabricar = oControl
                Exit For
            End If

        Next oControl

        For Each oControl As Control In ObtenerControles(Of TableLayoutPanel)(gb_uniones_fabricar)
            If oControl.Name = "tlp_uniones" Then
                tlp_secuencia_fabricar = oControl
                Exit For
            End If

        Next oControl

        For Each Oucntrol As Control In ObtenerControles(Of Button)(tlp_secuencia_fabricar)

            Dim boton As New Button
            ' Only buttons with Tag 1 are taken. The same joint id can appear more than once,
            ' because nothing removes repeats.
            If Oucntrol.Tag = 1 Then ' ya se ha validado si la union se puede fabricar o no
                boton = Oucntrol
                lista_id_uniones.Add(id_dato(boton.Text))
            End If
        Next

        Dim datos_union = New List(Of Hashtable)

        ' Each hashtable holds one key, "union", with the joint id as parsed from the button text.
        For Each union_fabricar In lista_id_uniones

            Dim tabla As New Hashtable

            tabla.Add("union", union_fabricar)
            datos_union.Add(tabla)

        Next

        Return datos_union
    End Function

    Public Function datos_orden_fabricacion(ByVal id_orden_fabricacion As Integer) As List(Of Hashtable)

        Dim tlp As New TableLayoutPanel
        Dim prod_form As New Form

        ' CONCAT returns NULL in MySQL when any argument is NULL. A welder or fitter code with no
        ' employees row therefore gives NULL, which is stored below as "Null".
        Dim query As String = "SELECT i.cod_isometrico, u.cod_union, CONCAT('(', p.soldador1, ') ', e1.apellidos, ',', e1.nombre) as soldador1, CONCAT('(', p.soldador2, ') ', e2.apellidos, ',', e2.nombre) as soldador2, 
CONCAT('(', p.montador1, ') ', e3.apellidos, ',', e3.nombre) as montador1, CONCAT('(', p.montador2, ') ', e4.apellidos, ',', e4.nombre) as montador2, p.id_datos_prefabricacion_union as id, p.id_union, p.id_orden_fabricacion 
FROM gstpr_wm_datos_prefabricacion_union as p LEFT JOIN gstpr_wm_uniones as u on u.id_union=p.id_union 
LEFT JOIN empleados as e1 on e1.cod_empleado=p.soldador1
LEFT JOIN empleados as e2 on e2.cod_empleado=p.soldador2
LEFT JOIN empleados as e3 on e3.cod_empleado=p.montador1
LEFT JOIN empleados as e4 on e4.cod_empleado=p.montador2
LEFT JOIN gstpr_wm_isometricos as i on i.id_isometrico=u.id_isometrico
WHERE p.f_eliminar IS NULL AND p.id_orden_fabricacion = " & id_orden_fabricacion
        Dim tabla As New DataTable
        tabla = Consulta_datatable(query)

        For Each formulario As Form In Application.OpenForms
            If formulario.Name = "Produccion" Then
                prod_form = formulario
                Exit For
            End If
        Next

        For Each oControl As Control In ObtenerControles(Of TableLayoutPanel)(prod_form)
            If oControl.Name = "tlp_planing" Then
                tlp = oControl
                Exit For
            End If
        Next
        ' Whatever sits in cell (2,0) of tlp_planing is replaced by a grid of this order's rows,
        ' spanning two columns and three rows.
        tlp.Controls.Remove(tlp.GetControlFromPosition(2, 0))

        Dim dtg_datos = New DataGridView
        dtg_datos = crear_datagridview(tabla, "dtg_datos_orden_fabricacion", 1, id_orden_fabricacion)
        tlp.Controls.Add(dtg_datos, 2, 0)
        tlp.SetColumnSpan(dtg_datos, 2)
        tlp.SetRowSpan(dtg_datos, 3)
        Dim datos As New List(Of Hashtable)

        For Each dtr_row In tabla.Rows
            Dim datos_union As New Hashtable

            datos_union.Add("id_orden_fabricacion", id_orden_fabricacion)
            datos_union.Add("id_union", dtr_row("id_union"))

            ' DBNull is stored as the text "Null", not as Nothing.
            datos_union.Add("soldador1", IIf(IsDBNull(dtr_row("soldador1")), "Null", dtr_row("soldador1")))
            datos_union.Add("soldador2", IIf(IsDBNull(dtr_row("soldador2")), "Null", dtr_row("soldador2")))
            datos_union.Add("montador1", IIf(IsDBNull(dtr_row("montador1")), "Null", dtr_row("montador1")))
            datos_union.Add("montador2", IIf(IsDBNull(dtr_row("montador2")), "Null", dtr_row("montador2")))
            datos.Add(datos_union)

        Next

        Return datos


    End Function

    ''' <summary>
    ''' The button Tag must hold a SQL query, such as the one set by modificar_tag_orden_ot. It is
    ''' run again on every wheel event. orden is shared with every button that uses this handler.
    ''' </summary>
    Public Sub boton_opciones_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim bt_orden As Button = sender
        Dim query = bt_orden.Tag
        Dim lista_opciones = consulta_lista_string(query)

        ' With no results, the button is left unchanged.
        If lista_opciones.Count = 0 Then
        Else
            Dim img_anterior As Image = bt_orden.BackgroundImage
            Dim font_anterior As Font = bt_orden.Font
            ' Wheel up steps back and wraps from 0 to the last option. Wheel down steps forward
            ' and wraps past the end to 0. Example: with 3 options and orden 2, wheel down makes
            ' orden 3, so option 0 is shown and orden is set to 0. Wheel up at 0 gives -1, which
            ' becomes 2.
            If e.Delta > 0 Then
                orden -= 1
                orden = IIf(orden < 0, lista_opciones.Count - 1, orden)
                ' On wheel up this branch is reached only if orden was already past the end, for
                ' example after the query returned fewer rows than before.
                If orden > lista_opciones.Count - 1 Then
                    bt_orden.Text = lista_opciones(0)
                    ' Only the text after the first ")" is drawn: "(4) abc" gives " abc". An
                    ' option without ")" makes index 1 throw. The full text stays in Text, hidden
                    ' by the transparent color and 3-point font.
                    Dim texto As String = bt_orden.Text.Split(")")(1)
                    Dim img As Bitmap = convertir_texto_imagen(texto, 0, 12)
                    bt_orden.BackgroundImage = img
                    bt_orden.BackgroundImageLayout = ImageLayout.Center
                    bt_orden.TextImageRelation = TextImageRelation.ImageAboveText
                    bt_orden.ForeColor = Color.Transparent
                    bt_orden.TextAlign = ContentAlignment.BottomLeft
                    bt_orden.Font = New Font("arial", 3, FontStyle.Regular)
                    orden = 0

                Else
                    bt_orden.Text = lista_opciones(orden)
                    Dim texto As String = bt_orden.Text.Split(")")(1)
                    Dim img As Bitmap = convertir_texto_imagen(texto, 0, 12)
                    bt_orden.BackgroundImage = img
                    bt_orden.BackgroundImageLayout = ImageLayout.Center
                    bt_orden.TextImageRelation = TextImageRelation.ImageAboveText
                    bt_orden.ForeColor = Color.Transparent
                    bt_orden.TextAlign = ContentAlignment.BottomLeft
                    bt_orden.Font = New Font("arial", 3, FontStyle.Regular)

                End If

            Else
                orden += 1
                orden = IIf(orden < 0, lista_opciones.Count - 1, orden)
                If orden > lista_opciones.Count - 1 Then
                    bt_orden.Text = lista_opciones(0)
                    Dim texto As String = bt_orden.Text.Split(")")(1)
                    Dim img As Bitmap = convertir_texto_imagen(texto, 0, 12)
                    bt_orden.BackgroundImage = img
                    bt_orden.BackgroundImageLayout = ImageLayout.Center
                    bt_orden.TextImageRelation = TextImageRelation.ImageAboveText
                    bt_orden.ForeColor = Color.Transparent
                    bt_orden.TextAlign = ContentAlignment.BottomLeft
                    bt_orden.Font = New Font("arial", 3, FontStyle.Regular)
                    orden = 0

                Else
                    bt_orden.Text = lista_opciones(orden)

                    Dim texto As String = bt_orden.Text.Split(")")(1)
                    Dim img As Bitmap = convertir_texto_imagen(texto, 0, 12)
                    bt_orden.BackgroundImage = img
                    bt_orden.BackgroundImageLayout = ImageLayout.Center
                    bt_orden.TextImageRelation = TextImageRelation.ImageAboveText
                    bt_orden.ForeColor = Color.Transparent
                    bt_orden.TextAlign = ContentAlignment.BottomLeft
                    bt_orden.Font = New Font("arial", 3, FontStyle.Regular)

                End If
            End If
            ' The replaced image is disposed. The old font is disposed only when it looks like a
            ' 3-point Arial from this handler, so a designer font is kept.
            If img_anterior IsNot Nothing AndAlso img_anterior IsNot bt_orden.BackgroundImage Then img_anterior.Dispose()
            If font_anterior IsNot bt_orden.Font AndAlso font_anterior.Size = 3 AndAlso font_anterior.Name = "Arial" Then font_anterior.Dispose()
        End If


    End Sub

    ''' <summary>
    ''' Finds the bt_orden button on the open Configurar_ot form. If that form is not open, a new
    ''' unattached Button gets the Tag and is returned.
    ''' </summary>
    Public Function modificar_tag_orden_ot(ByVal cod_ot As String) As Button
        Dim bt_ordenot As New Button
        Dim form As New Form

        For Each formulario As Form In Application.OpenForms
            If formulario.Name = "Configurar_ot" Then
                form = formulario
                Exit For
            End If
        Next

        For Each oControl As Control In ObtenerControles(Of Button)(form)
            If oControl.Name = "bt_orden" Then
                bt_ordenot = oControl
                Exit For
            End If
        Next oControl

        ' Lists live work orders of the current asunto with this cod_ot, highest indice first.
        ' Backslashes and quotes are doubled for the MySQL string literal: O'1 becomes 'O''1'.
        Dim tag = "SELECT indice as cod, id_ot as id FROM DodoM_ots WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & " AND cod_ot = '" & cod_ot.Replace("\", "\\").Replace("'", "''") & "' ORDER BY indice DESC;"
        bt_ordenot.Tag = tag
        Return bt_ordenot
    End Function

End Class
