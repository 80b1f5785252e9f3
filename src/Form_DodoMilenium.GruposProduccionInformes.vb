' Builds three workspace panels for the main form: production, certifications and reports. Each is
' a GroupBox with a bold caption, docked to fill, holding a percent-sized TableLayoutPanel. All
' layout pieces come from a Funciones helper created with the form's subject, user and client ids.
' The production panel nests helper-made group boxes and button tables. The certification panel is
' an empty, evenly divided grid. The reports panel is a grid of launcher buttons that open other
' forms or run report handlers, and each button is coloured by its column. The last routine opens
' the client-certificate import form after a permission check, or brings an already open one to
' the front.
Imports MySqlConnector
Imports System.Net.NetworkCredential
Imports System.Collections.Generic
Imports DocumentFormat.OpenXml.Office2010.Excel
Imports Color = System.Drawing.Color
Imports System.Security.Cryptography
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports System.Net.Mail
Imports JalnoVio.Form_configuracion_ot


Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Returns the production panel. Fabrication and assembly group boxes go in the left column,
    ''' and an actions box sits beside the assembly box. Rows 1 and 3 of the outer table receive no
    ''' control here.
    ''' </summary>
    Public Function Gb_Zproduccion() As GroupBox

        ' The helper gets the form's permission sets before any element table is built, so the
        ' button builders below can see them. Gb_Zcertificacion skips this copy.
        Dim cl As New Funciones(_asunto, _auth_id, _id_cliente)
        cl._permisos = _permisos
        cl._permisos_cptcn = _permisos_cptcn


        Dim Gb_Wproduccion As New GroupBox

        ' The name lets the panel be found among controls later. The bold font is the one the
        ' caption keeps after the loop at the end resets the contents to regular.
        Gb_Wproduccion.Name = "gb_Wproduccion"
        Gb_Wproduccion.Text = "Produccion OT"
        Gb_Wproduccion.Dock = DockStyle.Fill
        Gb_Wproduccion.Font = New Font(Gb_Wproduccion.Font, FontStyle.Bold)

        Dim tlp_Wproduccion As New TableLayoutPanel
        ' Whatever the helper returns replaces the empty table created on the previous line. Its
        ' own styles are cleared so that the loops below set the column and row sizes.
        tlp_Wproduccion = cl.crear_tlp(2, 4, "tlp_Wproduccion", 0)
        tlp_Wproduccion.ColumnStyles.Clear()

        ' Column 0 gets a weight of 0.6 and every other column gets 0.4. Percent styles are shared
        ' in proportion, so two columns split the width 60:40.
        For j As Integer = 0 To tlp_Wproduccion.ColumnCount - 1
            If j = 0 Then
                tlp_Wproduccion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.6))
            Else
                tlp_Wproduccion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.4))
            End If

        Next
        tlp_Wproduccion.RowStyles.Clear()
        ' Only rows 0 to 3 receive a style, with weights 0.3, 0.2, 0.25 and 0.25 (a sum of 1.0).
        ' Any further row the helper created would be left without one.
        For i As Integer = 0 To tlp_Wproduccion.RowCount - 1

            If i = 0 Then
                tlp_Wproduccion.RowStyles.Add(New RowStyle(SizeType.Percent, 0.3))
            ElseIf i = 1 Then
                tlp_Wproduccion.RowStyles.Add(New RowStyle(SizeType.Percent, 0.2))
            ElseIf i = 2 Then
                tlp_Wproduccion.RowStyles.Add(New RowStyle(SizeType.Percent, 0.25))
            ElseIf i = 3 Then
                tlp_Wproduccion.RowStyles.Add(New RowStyle(SizeType.Percent, 0.25))

            End If


        Next
        tlp_Wproduccion.Dock = DockStyle.Fill

        Dim gb_fabricacion As New GroupBox
        ' Box 1 is fabrication. It is placed at column 0, row 0 of the outer table.
        gb_fabricacion = cl.crear_groupbox(1)
        tlp_Wproduccion.Controls.Add(gb_fabricacion, 0, 0)


        Dim tlp_fabricacion_botones_del_servicio As New TableLayoutPanel


        ' The element table for box 1 is built with the box as its parent argument and is then
        ' added inside that box.
        tlp_fabricacion_botones_del_servicio = cl.crear_tlp_botones_elemento_genereal(1, _asunto, gb_fabricacion, 0)


        gb_fabricacion.Controls.Add(tlp_fabricacion_botones_del_servicio)

        Dim tlp_fabricacion_botones_configuracion As New TableLayoutPanel


        tlp_fabricacion_botones_configuracion = cl.crear_tlp_botones_genericos(1)


        ' The generic configuration buttons take cell (0,0) of the element table and span 4
        ' columns, forming a strip across its top.
        tlp_fabricacion_botones_del_servicio.Controls.Add(tlp_fabricacion_botones_configuracion, 0, 0)


        tlp_fabricacion_botones_del_servicio.SetColumnSpan(tlp_fabricacion_botones_configuracion, 4)


        Dim gb_montaje As New GroupBox
        ' Box 2 is assembly and mirrors the fabrication steps, placed at column 0, row 2.
        gb_montaje = cl.crear_groupbox(2)
        tlp_Wproduccion.Controls.Add(gb_montaje, 0, 2)


        Dim tlp_montaje_botones_del_servicio As New TableLayoutPanel


        tlp_montaje_botones_del_servicio = cl.crear_tlp_botones_elemento_genereal(2, _asunto, gb_montaje, 0)


        gb_montaje.Controls.Add(tlp_montaje_botones_del_servicio)

        Dim tlp_montaje_botones_configuracion As New TableLayoutPanel


        tlp_montaje_botones_configuracion = cl.crear_tlp_botones_genericos(2)


        tlp_montaje_botones_del_servicio.Controls.Add(tlp_montaje_botones_configuracion, 0, 0)


        tlp_montaje_botones_del_servicio.SetColumnSpan(tlp_montaje_botones_configuracion, 4)


        Dim gb_acciones As New GroupBox
        ' The actions box sits at column 1, row 2, beside the assembly box.
        gb_acciones = cl.crear_acciones(2)
        tlp_Wproduccion.Controls.Add(gb_acciones, 1, 2)
        Gb_Wproduccion.Controls.Add(tlp_Wproduccion)

        ' Only the direct children (the outer table) get the regular font. Nested controls that do
        ' not set their own font inherit it, while the group box caption stays bold.
        For Each ctrl As Control In Gb_Wproduccion.Controls
            ctrl.Font = New Font(Gb_Wproduccion.Font, FontStyle.Regular)
        Next
        Return Gb_Wproduccion
    End Function

    ''' <summary>
    ''' Returns the certifications panel: an 11-by-5 request to the table helper, sized evenly and
    ''' left without child controls.
    ''' </summary>
    Public Function Gb_Zcertificacion() As GroupBox

        ' Permissions are not copied onto this helper, unlike in the other two builders.
        Dim cl As New Funciones(_asunto, _auth_id, _id_cliente)


        Dim gb_Wcertificacion As New GroupBox
        gb_Wcertificacion.Name = "gb_Wcertificacion"
        gb_Wcertificacion.Text = "Certificaciones"
        gb_Wcertificacion.Dock = DockStyle.Fill
        gb_Wcertificacion.Font = New Font(gb_Wcertificacion.Font, FontStyle.Bold)

        Dim consulta_todos_datos As String =
                     "SELECT id_ot as id, CONCAT(cod_ot, '-', indice) as cod FROM DodoM_ots WHERE f_eliminar IS NULL AND id_asunto = " & _asunto
        todos_datos = cl.consulta_lista_string(consulta_todos_datos)

        'Procedemos a crear la estructura( el TableLayoutPanel) que va a contener los GroupBox
        Dim tlp_Wcertificacion As New TableLayoutPanel
        tlp_Wcertificacion = cl.crear_tlp(11, 5, "tlp_Wcertificacion", 0)
        tlp_Wcertificacion.ColumnStyles.Clear()
        'Recorremos las columnas para poder agregarlas y redimensionarlas
        For j As Integer = 0 To tlp_Wcertificacion.ColumnCount - 1
            ' VB's / operator gives a Double, so with 11 columns each column gets about 0.0909
            ' rather than integer zero. The rows follow the same rule, for example 5 rows get 0.2
            ' each.
            tlp_Wcertificacion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_Wcertificacion.ColumnCount))
        Next
        tlp_Wcertificacion.RowStyles.Clear()
        For i As Integer = 0 To tlp_Wcertificacion.RowCount - 1
            tlp_Wcertificacion.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_Wcertificacion.RowCount))
        Next
        tlp_Wcertificacion.Dock = DockStyle.Fill

        gb_Wcertificacion.Controls.Add(tlp_Wcertificacion)
        For Each ctrl As Control In gb_Wcertificacion.Controls
            ctrl.Font = New Font(gb_Wcertificacion.Font, FontStyle.Regular)
        Next
        Return gb_Wcertificacion
    End Function

    ''' <summary>
    ''' Returns the reports panel. Roughly thirty launcher buttons are made, placed in fixed cells
    ''' of an 11-column grid and given a background colour by column. Three of them appear only for
    ''' specific user ids.
    ''' </summary>
    Public Function Gb_Zinformes() As GroupBox

        Dim cl As New Funciones(_asunto, _auth_id, _id_cliente)
        cl._permisos = _permisos
        cl._permisos_cptcn = _permisos_cptcn

        Dim gb_Winformes As New GroupBox
        gb_Winformes.Name = "gb_Winformes"
        gb_Winformes.Text = "informes"
        gb_Winformes.Dock = DockStyle.Fill
        gb_Winformes.Font = New Font(gb_Winformes.Font, FontStyle.Bold)


        Dim consulta_todos_datos As String =
                     "SELECT id_ot as id, CONCAT(cod_ot, '-', indice) as cod FROM DodoM_ots WHERE f_eliminar IS NULL AND id_asunto = " & _asunto
        todos_datos = cl.consulta_lista_string(consulta_todos_datos)

        'Procedemos a crear la estructura( el TableLayoutPanel) que va a contener los GroupBox
        Dim tlp_Winformes As New TableLayoutPanel
        ' Same even sizing as the certification grid. The placements below use columns 0 to 10 and
        ' rows 0 to 4.
        tlp_Winformes = cl.crear_tlp(11, 5, "tlp_Winformes", 0)
        tlp_Winformes.ColumnStyles.Clear()
        'Recorremos las columnas para poder agregarlas y redimensionarlas
        For j As Integer = 0 To tlp_Winformes.ColumnCount - 1
            tlp_Winformes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_Winformes.ColumnCount))
        Next
        tlp_Winformes.RowStyles.Clear()
        For i As Integer = 0 To tlp_Winformes.RowCount - 1
            tlp_Winformes.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_Winformes.RowCount))
        Next
        tlp_Winformes.Dock = DockStyle.Fill


        ' Reads the certification view type from the client contract for this client and subject.
        ' It becomes the fourth argument of the economic-control button, in the slot where other
        ' buttons pass "0" or "1".
        Dim Tipo_vista_certificacion As String = cl.Consulta_string("SELECT tipo_vista_certificacion FROM DodoM_contrato_cliente WHERE id_cliente = " & _id_cliente & " AND id_asunto = " & _asunto & ";", "tipo_vista_certificacion")

        ' When the lookup yields an empty string, the integer 2 is stored and converted implicitly
        ' to "2".
        If Tipo_vista_certificacion = "" Then
            Tipo_vista_certificacion = 2
        End If


        ' These New buttons are placeholders that the helper's return values replace below. Only
        ' the buttons added to tlp_Winformes appear on screen.
        Dim bt_configurar_ot As New Button
        Dim bt_control_economico As New Button
        Dim bt_produccion_equipos As New Button
        Dim bt_desglose_produccion As New Button
        Dim bt_partes_trabajadores As New Button
        Dim bt_resumen_c_e As New Button
        Dim bt_resumen_tnp As New Button
        Dim bt_resumen_ot As New Button
        Dim bt_casar_horas_ot As New Button
        Dim bt_tnp_open As New Button
        Dim bt_revisar_parte_cliente As New Button
        Dim bt_resumen_produccion As New Button
        Dim bt_importar_cliente_certif As New Button
        Dim bt_welding_map As New Button
        Dim bt_isometricos_liberado As New Button
        Dim bt_pe_end_marcaje As New Button
        Dim bt_panel_descarga As New Button
        Dim bt_control_material As New Button
        Dim bt_configurar_dia_sch_mat As New Button
        Dim bt_mediciones As New Button
        Dim bt_check_list_bridadas As New Button
        Dim bt_uniones_incompletas As New Button
        Dim bt_informe_general As New Button
        Dim bt_informe_uniones_nuevas As New Button
        Dim bt_certificacion_origen As New Button
        Dim bt_ultimo_dia As New Button
        Dim bt_cambios_calidad As New Button
        Dim bt_cambios_produccion As New Button
        Dim bt_spool_soportes As New Button
        Dim bt_gestion_soportes As New Button
        Dim bt_lornerel_import As New Button
        Dim bt_homologacion_soldadores As New Button
        Dim bt_mover_certifUni As New Button

        Dim bt_antigua_produccion As Button = cl.crear_cuadro_herramienta(5, "bt_antigua_produccion", "Ejemplo", "Ejemplo", 1)
        bt_antigua_produccion.Dock = DockStyle.Fill
        AddHandler bt_antigua_produccion.MouseClick, AddressOf cl.abrir_montar_union


        bt_configurar_ot = cl.crear_cuadro_herramienta(5, "bt_configurar_ot", "Configurar OT", "1", 1)
        bt_configurar_ot.Dock = DockStyle.Fill
        ' MouseClick handlers receive (sender, MouseEventArgs), so parameterless openers are
        ' wrapped in lambdas. Note that MouseClick fires for mouse clicks only, not for keyboard
        ' activation with Enter or Space.
        AddHandler bt_configurar_ot.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                    Abrir_form_nueva_ot()
                                                End Sub

        ' This is the only button whose fourth argument comes from data instead of a literal.
        bt_control_economico = cl.crear_cuadro_herramienta(5, "bt_control_economico", "Control Económ.", Tipo_vista_certificacion, 1)
        bt_control_economico.Dock = DockStyle.Fill
        AddHandler bt_control_economico.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                        Abrir_form_control_economico(sender, e)
                                                    End Sub

        bt_produccion_equipos = cl.crear_cuadro_herramienta(5, "bt_produccion_equipos", "Producción Equipos", "3", 1)
        bt_produccion_equipos.Dock = DockStyle.Fill
        AddHandler bt_produccion_equipos.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                         Abrir_form_produccion_equipos()
                                                     End Sub

        bt_desglose_produccion = cl.crear_cuadro_herramienta(5, "bt_desglose_produccion", "Desglose Producción", "0", 1)
        bt_desglose_produccion.Dock = DockStyle.Fill
        AddHandler bt_desglose_produccion.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                          Abrir_form_desglose_produccion_inversiones()
                                                      End Sub

        bt_partes_trabajadores = cl.crear_cuadro_herramienta(5, "bt_partes_trabajadores", "Partes Trabajo", "0", 1)
        bt_partes_trabajadores.Dock = DockStyle.Fill
        AddHandler bt_partes_trabajadores.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                          Abrir_form_HorasEmpleados()
                                                      End Sub

        bt_resumen_c_e = cl.crear_cuadro_herramienta(5, "bt_resumen_c_e", "Resumen C.E.", "0", 1)
        bt_resumen_c_e.Dock = DockStyle.Fill
        AddHandler bt_resumen_c_e.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                  Abrir_form_resumen_ce()
                                              End Sub

        bt_resumen_tnp = cl.crear_cuadro_herramienta(5, "bt_resumen_tnp", "Resumen TNP", "0", 1)
        bt_resumen_tnp.Dock = DockStyle.Fill
        AddHandler bt_resumen_tnp.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                  Abrir_form_resumen_tnp()
                                              End Sub
        bt_casar_horas_ot = cl.crear_cuadro_herramienta(5, "bt_casar_horas_ot", "Casar Horas Ot", "0", 1)
        bt_casar_horas_ot.Dock = DockStyle.Fill
        AddHandler bt_casar_horas_ot.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                     Abrir_form_casar_horas_ot()
                                                 End Sub


        bt_tnp_open = cl.crear_cuadro_herramienta(5, "bt_tnp_open", "TNP", "0", 1)
        bt_tnp_open.Dock = DockStyle.Fill
        AddHandler bt_tnp_open.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                               Abrir_form_tnp()
                                           End Sub
        bt_revisar_parte_cliente = cl.crear_cuadro_herramienta(5, "bt_revisar_parte_cliente", "Revisar_parte_cliente", "0", 1)
        bt_revisar_parte_cliente.Dock = DockStyle.Fill
        AddHandler bt_revisar_parte_cliente.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                            Abrir_revisar_parte_cliente()
                                                        End Sub

        bt_resumen_ot = cl.crear_cuadro_herramienta(5, "bt_resumen_ot", "Resumen OT", "0", 1)
        bt_resumen_ot.Dock = DockStyle.Fill
        AddHandler bt_resumen_ot.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                 Abrir_form_resumen_ot()
                                             End Sub
        bt_resumen_produccion = cl.crear_cuadro_herramienta(5, "bt_resumen_produccion", "Resumen Producción", "0", 1)
        bt_resumen_produccion.Dock = DockStyle.Fill
        AddHandler bt_resumen_produccion.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                         Abrir_form_resumen_produccion()
                                                     End Sub
        bt_importar_cliente_certif = cl.crear_cuadro_herramienta(5, "bt_importar_cliente_certif", "Importar Certif", "0", 1)
        bt_importar_cliente_certif.Dock = DockStyle.Fill
        AddHandler bt_importar_cliente_certif.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                              Abrir_form_importar_cliente_certif()
                                                          End Sub
        bt_welding_map = cl.crear_cuadro_herramienta(5, "bt_welding_map", "Welding Map", "0", 1)
        bt_welding_map.Dock = DockStyle.Fill
        ' Methods with a matching (sender, e) signature are bound directly with AddressOf, as here
        ' and for the report handlers below.
        AddHandler bt_welding_map.MouseClick, AddressOf abrir_ensayar_union

        ' The control name passed here differs from the variable name. Lookups by name must use
        ' "bt_ensayos_liberados".
        bt_isometricos_liberado = cl.crear_cuadro_herramienta(5, "bt_ensayos_liberados", "Isometricos Liberados", "0", 1)
        bt_isometricos_liberado.Dock = DockStyle.Fill
        AddHandler bt_isometricos_liberado.MouseClick, AddressOf cl.abrir_ensayos_liberados

        bt_pe_end_marcaje = cl.crear_cuadro_herramienta(5, "bt_pe_end_marcaje", "Marcaje END Batch", "0", 1)
        bt_pe_end_marcaje.Dock = DockStyle.Fill
        AddHandler bt_pe_end_marcaje.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                     Abrir_form_pe_end_marcaje()
                                                 End Sub
        bt_panel_descarga = cl.crear_cuadro_herramienta(5, "bt_panel_descargas", "Panel Descargas", "0", 1)
        bt_panel_descarga.Dock = DockStyle.Fill
        AddHandler bt_panel_descarga.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                     Abrir_form_panel_descargas()
                                                 End Sub
        bt_control_material = cl.crear_cuadro_herramienta(5, "bt_control_materiales", "Control Materiales", "0", 1)
        bt_control_material.Dock = DockStyle.Fill
        AddHandler bt_control_material.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                       Abrir_form_control_materiales()
                                                   End Sub

        bt_configurar_dia_sch_mat = cl.crear_cuadro_herramienta(5, "bt_configurar_dia_sch_mat", "Cofigurar Diametro, Sch y materiales", "0", 1)
        bt_configurar_dia_sch_mat.Dock = DockStyle.Fill
        AddHandler bt_configurar_dia_sch_mat.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                             Abrir_form_configurar_dia_sch_mat()
                                                         End Sub

        bt_mediciones = cl.crear_cuadro_herramienta(5, "bt_mediciones", "Mediciones proyecto", "0", 1)
        bt_mediciones.Dock = DockStyle.Fill
        AddHandler bt_mediciones.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                 Abrir_form_mediciones()
                                             End Sub
        bt_check_list_bridadas = cl.crear_cuadro_herramienta(5, "bt_check_list_bridadas", "Check list bridadas", "0", 1)
        bt_check_list_bridadas.Dock = DockStyle.Fill
        AddHandler bt_check_list_bridadas.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                          Abrir_form_check_list_bridadas()
                                                      End Sub

        bt_uniones_incompletas = cl.crear_cuadro_herramienta(5, "bt_uniones_incompletas", "Uniones Incompletas", "0", 1)
        bt_uniones_incompletas.Dock = DockStyle.Fill
        AddHandler bt_uniones_incompletas.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                          Abrir_form_uniones_incompletas()
                                                      End Sub

        bt_informe_general = cl.crear_cuadro_herramienta(5, "bt_informe_general", "Informe General", "0", 1)
        bt_informe_general.Dock = DockStyle.Fill
        ' Binding to these methods directly means they receive the clicked button as sender.
        AddHandler bt_informe_general.MouseClick, AddressOf consulta_informe_proyecto_total

        bt_informe_uniones_nuevas = cl.crear_cuadro_herramienta(5, "bt_informe_uniones_nuevas", "Uniones Nuevas", "0", 1)
        bt_informe_uniones_nuevas.Dock = DockStyle.Fill
        AddHandler bt_informe_uniones_nuevas.MouseClick, AddressOf consulta_informe_uniones_nuevas

        bt_certificacion_origen = cl.crear_cuadro_herramienta(5, "bt_certificacion_origen", "Certificación", "0", 1)
        bt_certificacion_origen.Dock = DockStyle.Fill
        AddHandler bt_certificacion_origen.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                           Abrir_form_certificaciones_a_origen()
                                                       End Sub


        bt_ultimo_dia = cl.crear_cuadro_herramienta(5, "bt_ultimo_dia", "Ultimo día", "0", 1)
        bt_ultimo_dia.Dock = DockStyle.Fill
        AddHandler bt_ultimo_dia.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                 Abrir_form_ultimo_dia()
                                             End Sub

        bt_cambios_calidad = cl.crear_cuadro_herramienta(5, "bt_cambios_calidad", "Cambios de Calidad", "0", 1)
        bt_cambios_calidad.Dock = DockStyle.Fill
        AddHandler bt_cambios_calidad.MouseClick, AddressOf consulta_informe_cambios_calidad_produccion

        bt_cambios_produccion = cl.crear_cuadro_herramienta(5, "bt_cambios_produccion", "Cambios de Produccion", "0", 1)
        bt_cambios_produccion.Dock = DockStyle.Fill
        ' Both change buttons route to the same handler, so the sender argument is the only thing
        ' that tells quality from production.
        AddHandler bt_cambios_produccion.MouseClick, AddressOf consulta_informe_cambios_calidad_produccion


        bt_spool_soportes = cl.crear_cuadro_herramienta(5, "bt_spool_soportes", "Cronograma Spool - Soportes", "1", 1)
        bt_spool_soportes.Dock = DockStyle.Fill
        AddHandler bt_spool_soportes.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                     Abrir_form_cronograma()
                                                 End Sub

        bt_gestion_soportes = cl.crear_cuadro_herramienta(5, "bt_gestion_soportes", "Gestión Soportes", "1", 1)
        bt_gestion_soportes.Dock = DockStyle.Fill
        AddHandler bt_gestion_soportes.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                       Abrir_form_gestion_soportes()
                                                   End Sub

        bt_lornerel_import = cl.crear_cuadro_herramienta(5, "bt_lornerel_import", "Importación LorneRel (CSV)", "1", 1)
        bt_lornerel_import.Dock = DockStyle.Fill
        AddHandler bt_lornerel_import.MouseClick, Sub(sender As Object, e As MouseEventArgs)
                                                      Abrir_form_lornerel_importacion()
                                                  End Sub

        bt_homologacion_soldadores = cl.crear_cuadro_herramienta(5, "bt_homologacion_soldadores", "Homolog. Soldadores", "0", 1)
        bt_homologacion_soldadores.Dock = DockStyle.Fill
        AddHandler bt_homologacion_soldadores.MouseClick, AddressOf Abrir_form_homologacion_soldadores

        ' Cell map: columns 0, 2, 4 to 8 and 10 hold the general buttons, and no two share a cell.
        ' Columns 1 and 3 stay empty, and column 9 is reserved for the restricted buttons. Moving
        ' a button to another column also changes its colour.
        tlp_Winformes.Controls.Add(bt_configurar_ot, 0, 0)
        tlp_Winformes.Controls.Add(bt_resumen_ot, 0, 3)
        tlp_Winformes.Controls.Add(bt_resumen_tnp, 0, 4)
        tlp_Winformes.Controls.Add(bt_control_economico, 2, 0)
        tlp_Winformes.Controls.Add(bt_importar_cliente_certif, 2, 2)
        tlp_Winformes.Controls.Add(bt_resumen_c_e, 2, 4)
        tlp_Winformes.Controls.Add(bt_produccion_equipos, 4, 0)
        tlp_Winformes.Controls.Add(bt_desglose_produccion, 5, 0)
        tlp_Winformes.Controls.Add(bt_tnp_open, 4, 1)
        tlp_Winformes.Controls.Add(bt_control_material, 4, 2)
        tlp_Winformes.Controls.Add(bt_resumen_produccion, 4, 4)
        tlp_Winformes.Controls.Add(bt_partes_trabajadores, 6, 0)
        tlp_Winformes.Controls.Add(bt_revisar_parte_cliente, 6, 1)
        tlp_Winformes.Controls.Add(bt_casar_horas_ot, 6, 2)
        tlp_Winformes.Controls.Add(bt_welding_map, 8, 0)
        tlp_Winformes.Controls.Add(bt_check_list_bridadas, 8, 1)
        tlp_Winformes.Controls.Add(bt_isometricos_liberado, 8, 2)
        tlp_Winformes.Controls.Add(bt_pe_end_marcaje, 10, 2)
        tlp_Winformes.Controls.Add(bt_uniones_incompletas, 8, 4)
        tlp_Winformes.Controls.Add(bt_panel_descarga, 10, 0)
        tlp_Winformes.Controls.Add(bt_configurar_dia_sch_mat, 10, 1)
        tlp_Winformes.Controls.Add(bt_mediciones, 10, 4)
        tlp_Winformes.Controls.Add(bt_ultimo_dia, 6, 3)
        tlp_Winformes.Controls.Add(bt_cambios_produccion, 4, 3)
        tlp_Winformes.Controls.Add(bt_cambios_calidad, 8, 3)
        tlp_Winformes.Controls.Add(bt_spool_soportes, 7, 0)
        tlp_Winformes.Controls.Add(bt_gestion_soportes, 7, 3)
        tlp_Winformes.Controls.Add(bt_lornerel_import, 7, 1)
        tlp_Winformes.Controls.Add(bt_homologacion_soldadores, 7, 2)

        ' The general report, new joints report and certification buttons are added only when
        ' _auth_id equals one of these three values. Otherwise column 9 stays empty and their
        ' handlers are never reachable.
        If _auth_id = 13097 Or _auth_id = 5541 Or _auth_id = 5647 Then
            tlp_Winformes.Controls.Add(bt_informe_general, 9, 4)
            tlp_Winformes.Controls.Add(bt_informe_uniones_nuevas, 9, 3)
            tlp_Winformes.Controls.Add(bt_certificacion_origen, 9, 2)
        End If

        ' Styling runs after all placements so that the conditional buttons are included. Each
        ' button fills its cell with a 2-pixel margin and drops the visual-style background so
        ' that BackColor shows.
        For Each Controlb In cl.ObtenerControles(Of Button)(tlp_Winformes)
            Controlb.Dock = DockStyle.Fill
            Controlb.Margin = New Padding(2)
            Controlb.FlatStyle = FlatStyle.Standard
            Controlb.UseVisualStyleBackColor = False

            ' Cambiar color de fondo y hacer el texto visible
            Controlb.TextAlign = ContentAlignment.MiddleCenter

            ' The colour comes from the layout column, so all buttons in one column share it. For
            ' example, bt_resumen_tnp at (0,4) and bt_configurar_ot at (0,0) are both AliceBlue.
            ' Columns above 10 would keep their default colour.
            Select Case tlp_Winformes.GetColumn(Controlb)
                Case 0
                    Controlb.BackColor = Color.AliceBlue

                Case 1
                    Controlb.BackColor = Color.Aqua

                Case 2
                    Controlb.BackColor = Color.Beige

                Case 3
                    Controlb.BackColor = Color.Blue

                Case 4
                    Controlb.BackColor = Color.Brown

                Case 5
                    Controlb.BackColor = Color.Coral

                Case 6
                    Controlb.BackColor = Color.PaleVioletRed

                Case 7
                    Controlb.BackColor = Color.LightGreen

                Case 8
                    Controlb.BackColor = Color.Honeydew

                Case 9
                    Controlb.BackColor = Color.Khaki

                Case 10
                    Controlb.BackColor = Color.Magenta

            End Select
        Next

        ' The table is added to the group box only after all buttons are placed and styled. The
        ' font reset then makes the contents regular while the caption stays bold.
        gb_Winformes.Controls.Add(tlp_Winformes)
        For Each ctrl As Control In gb_Winformes.Controls
            ctrl.Font = New Font(gb_Winformes.Font, FontStyle.Regular)
        Next
        Return gb_Winformes
    End Function

    ''' <summary>
    ''' Opens the client-certificate import window when the user holds its form permission. If a
    ''' window with that name is already open, it is activated instead of a second one being shown.
    ''' </summary>
    Sub Abrir_form_importar_cliente_certif()
        If ValidarPermisoFormulario("acceso_form_importar_cliente_certif") Then
            ' The subject is passed as a string here and converted back to an integer when
            ' assigned to the form below.
            Dim metodos_generales As New Funciones(CStr(Me._asunto), Me._auth_id, Me._id_cliente)
            Dim f_ic As New Importar_Cliente_Certif

            Dim nombre_form As String = "Importar_Cliente_Certif"
            ' The open-window check and the activation loop both match on the form's Name
            ' property, so the form's Name must equal nombre_form for an existing window to be
            ' found.
            If metodos_generales.existe_formulario_abierto(nombre_form) = False Then

                ' The new window receives the caller's subject, its displayed text, the user and
                ' client ids and both permission sets. It is shown non-modally with this form as
                ' its caller.
                f_ic._asunto = CInt(Me._asunto)
                f_ic.texto_asunto = Me.tb_asunto.Text

                f_ic._auth_id = Me._auth_id
                f_ic._id_cliente = Me._id_cliente
                f_ic._permisos = Me._permisos
                f_ic._permisos_cptcn = Me._permisos_cptcn

                f_ic.formllamador = Me
                f_ic.Show()
            Else
                ' Stops at the first open form with a matching name and brings it to the front.
                For Each frm As System.Windows.Forms.Form In Application.OpenForms
                    If frm.Name = nombre_form Then
                        frm.Activate()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
End Class
