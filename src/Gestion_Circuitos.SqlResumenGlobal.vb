' Holds the form's constructor, assorted UI state fields and Enter-key helpers for text boxes,
' plus shared SQL builders for the project-wide summary. The builders produce MySQL text for three
' things: required versus executed END counts, the id of the last stage in the project's catalog,
' and inch totals per circuit split by welded, field and shop. Each builder writes ids as
' invariant digits and splices in fragments from CircuitoDetalleConsultas,
' CircuitoSpoolAsignacion, CircuitoFechasCatalogo and ProduccionPulgadasSql, so the aliases those
' fragments expect (rq, trm, ub, g, u, tu) must match the joins written here.
Imports System.Collections.Generic
Imports System.Data.DataRowExtensions
Imports System.Data.SqlClient.SqlDataReader
Imports System.Text.RegularExpressions
Imports MySqlConnector
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Imports System.Data.SqlClient

Partial Public Class Gestion_Circuitos

    Private _ruta As String = ""
    Private orden As Integer = 0
    Private cadena_busqueda As String = ""
    Private bt_seleccionados As New List(Of String)()
    Private hsh_elemento As New Hashtable()
    Private TextBoxEnterActions As New Dictionary(Of TextBox, Action)()
    Private _idCircuitoDosierCargado As Integer = -1

    ''' <summary>
    ''' The constructor only builds the designer controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Each call adds another KeyDown handler, so registering the same box twice runs the action
    ''' twice per Enter. SuppressKeyPress keeps the Enter key from reaching the box itself.
    ''' </summary>
    Public Sub RegistrarTextBox(tb As TextBox, accion As Action(Of Object, EventArgs))
        AddHandler tb.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                   If e.KeyCode = Keys.Enter Then
                                       e.SuppressKeyPress = True
                                       accion(sender, e)
                                   End If
                               End Sub
    End Sub

    ''' <summary>
    ''' Runs the action stored for the box in TextBoxEnterActions; a box with no entry ignores
    ''' Enter. DirectCast throws if the sender is not a TextBox.
    ''' </summary>
    Private Sub TextBox_EnterPressed(sender As Object, e As KeyEventArgs)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            Dim tb As TextBox = DirectCast(sender, TextBox)
            If TextBoxEnterActions.ContainsKey(tb) Then
                TextBoxEnterActions(tb).Invoke()
            End If
        End If
    End Sub

#Region "Reparto Actividad"

    ' --- Helpers de SQL ------------------------------------------

    Private Shared Function SqlEndGlobales(idAsunto As Integer) As String
        ' Invariant formatting keeps group separators out of the id spliced into the SQL.
        Dim sa = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' Total de END requeridos y los ya ejecutados en el asunto; el estado de
        ' cada uno lo da SqlExprEstado.
        Dim exprEstado = CircuitoDetalleConsultas.SqlExprEstado("rq")
        ' COUNT(*) counts every live required END of the project. SUM over the comparison counts
        ' rows whose state expression equals 3, since MySQL treats true as 1; with no rows, SUM
        ' yields NULL instead of 0.
        Return "SELECT COUNT(*) AS requeridos, " &
               "SUM(" & exprEstado & " = " &
               (3).ToString(Globalization.CultureInfo.InvariantCulture) & ") AS ejecutados " &
               "FROM gstpr_wm_end_requeridos rq " &
               "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL " &
               "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
               "WHERE rq.f_eliminar IS NULL AND i.id_asunto = " & sa & ";"
    End Function

    ''' <summary>
    ''' Rows are ordered descending by orden_tabla, with id_circ_fechas breaking ties, and LIMIT 1
    ''' keeps the top one. A project with no live stages returns no row.
    ''' </summary>
    Private Shared Function SqlIdEtapaFinal(idAsunto As Integer) As String
        ' id_circ_fechas de la última etapa del catálogo del asunto (la etapa
        ' final), por orden_tabla y, a igualdad, por id_circ_fechas.
        Return "SELECT cf.id_circ_fechas FROM DodoM_circuitos_fechas cf " &
               "WHERE cf.f_eliminar IS NULL" & CircuitoFechasCatalogo.FiltroAsunto(idAsunto, "cf") & " " &
               "ORDER BY cf.orden_tabla DESC, cf.id_circ_fechas DESC LIMIT 1"
    End Function

    Private Shared Function SqlPulgadasPorCircuito(idAsunto As Integer) As String
        ' Total de pulgadas (diametro_centesimal) por circuito del asunto. Las
        ' uniones se recorren con la cadena compartida de CircuitoSpoolAsignacion
        ' y se parten además en soldadas y campo/taller. Sólo cuentan las
        ' uniones en producción.
        Dim sa = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' Circuito al que pertenece cada unión.
        Dim colCircuito = CircuitoSpoolAsignacion.SqlColIdCircuitoUnion(idAsunto, "trm")
        ' Welded condition shared by the welded totals; each split combines it with the field or
        ' shop test on alias ub.
        Dim condSoldada = CircuitoDetalleConsultas.SqlExprFabricada()
        ' Rows are grouped by the circuit column. The inner join to circuits drops unions whose
        ' circuit is not a live circuit. The production join only matches rows with a weld date.
        ' Unions with no diameter row add NULL, which SUM ignores.
        Return "SELECT " & colCircuito & " AS id_circuito, " &
               "SUM(d.diametro_centesimal) AS total_pulgadas, " &
               SumaPulgadas(condSoldada, "pulgadas_soldadas") & ", " &
               SumaPulgadas(ProduccionPulgadasSql.SqlExprEsCampo("ub"), "pulgadas_campo") & ", " &
               SumaPulgadas(ProduccionPulgadasSql.SqlExprEsTaller("ub"), "pulgadas_taller") & ", " &
               SumaPulgadas(condSoldada & " AND " & ProduccionPulgadasSql.SqlExprEsCampo("ub"), "soldadas_campo") & ", " &
               SumaPulgadas(condSoldada & " AND " & ProduccionPulgadasSql.SqlExprEsTaller("ub"), "soldadas_taller") & " " &
               CircuitoSpoolAsignacion.SqlFromUnionesConTramo(idAsunto, "trm") &
               "LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
               "AND i.f_eliminar IS NULL " &
               "INNER JOIN gstpr_wm_circuitos c ON c.id_circuito = " & colCircuito & " AND c.f_eliminar IS NULL " &
               "LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union " &
               "AND p.f_eliminar IS NULL AND p.fecha_soldado IS NOT NULL " &
               "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union " &
               "AND g.f_eliminar IS NULL " & ProduccionPulgadasSql.SqlJoinUbicacion("g", "ub") &
               "LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union " &
               "LEFT JOIN gstpr_iso_diametros d ON d.id_diametro = g.diametro " &
               "WHERE u.f_eliminar IS NULL AND u.is_produccion = '1' AND i.id_asunto = " & sa &
               ProduccionPulgadasSql.SqlWhereFiltroPulgadasTuberiaCircuito("u", "tu") &
               " GROUP BY " & colCircuito & ";"
    End Function

    ''' <summary>
    ''' Example: unions of 2.00 and 3.00 where only the first meets the condition give 2.00. A NULL
    ''' diameter adds nothing, because SUM skips NULL.
    ''' </summary>
    Private Shared Function SumaPulgadas(condicion As String, alias_ As String) As String
        ' Suma las pulgadas de las uniones que cumplen la condición.
        Return "SUM(IF(" & condicion & ", d.diametro_centesimal, 0)) AS " & alias_
    End Function

#End Region

End Class
