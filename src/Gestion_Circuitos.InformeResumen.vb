' Builds the circuit summary spreadsheet. It queries the summary for the current tipoResumen,
' keeps 38 chosen columns and puts them in a fixed order, then queries the summary for type 2.
' Each table goes into its own DataSet, and both are handed to Formatos_Excel under a file name
' with today's date. ModoGrid lists the grid modes, and Sin_seleccion is an alias of Circuitos.
Imports DocumentFormat.OpenXml.Office2021.Excel.NamedSheetViews
Imports System.Diagnostics.Eventing.Reader
Imports MySqlConnector
Imports System.Diagnostics.Tracing
Imports System.Runtime.CompilerServices
Imports System.IO.Compression
Imports System.Data.SqlClient
Imports System.Security.Principal
Imports System.Collections.Concurrent
Imports System.Net.Mail
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Threading.Tasks
Imports System.Windows.Forms


Partial Public Class Gestion_Circuitos
    Inherits Form

    Partial Friend NotInheritable Class ResumenCircuitosTarea

        Friend Async Function GenerarInformeResumen() As Task
            Dim res As New DataTable
            ' The first argument follows the current tipoResumen, while the second query below
            ' always asks for type 2.
            Dim tabla As DataTable = funciones.Consulta_datatable(funciones.consulta_resumen_circuitos(tipoResumen, False))
            Dim tabla_filt As New DataTable()
            ' Each of these 38 names gets a SetOrdinal call below. A name added here needs its own
            ' placement, or its column is left wherever the ordering pushes it.
            Dim cols As New List(Of String) From {"responsable", "sistema", "subsistema", "cod_circuito", "cod_unidad", "isos_x_circuito", "total_pulgadas", "pulgadas_soldadas", "pulgadas_pdtes", "proporcion_soldado",
                                 "cod_prueba", "presion", "categoria", "Aceptado", "Aprobado", "Autorizado", "Diseño", "Endiscado", "Fin mecanico previsto", "Entrega_cliente_Dosier", "Fin_mecanico", "Realizado", "Rearmado", "notas",
                                  "avance_pintura", "avance_traceado", "metros_totales", "metros_montados", "metros_pendientes", "avance_aislamiento", "emitidas_CLIENTE_A", "emitidas_CLIENTE_B",
                                   "emitidas_SOLVIREL_A", "emitidas_SOLVIREL_B", "corregidas_CLIENTE_A", "corregidas_CLIENTE_B", "corregidas_SOLVIREL_A", "corregidas_SOLVIREL_B"}
            ' If the query lacks any listed column, the matching Columns(name) lookup below
            ' returns Nothing, and SetOrdinal then throws a NullReferenceException.
            tabla_filt = funciones.FiltrarColumnasDataTable(tabla, cols)
            ' These calls must run in ascending order. SetOrdinal(k) moves the column to index k
            ' and shifts the columns from k onward, so positions already set stay put. For
            ' example, if "Diseño" sits at index 20 when SetOrdinal(13) runs, the columns at 13–19
            ' move to 14–20.
            tabla_filt.Columns("responsable").SetOrdinal(0)
            tabla_filt.Columns("sistema").SetOrdinal(1)
            tabla_filt.Columns("subsistema").SetOrdinal(2)
            tabla_filt.Columns("cod_circuito").SetOrdinal(3)
            tabla_filt.Columns("cod_unidad").SetOrdinal(4)
            tabla_filt.Columns("isos_x_circuito").SetOrdinal(5)
            tabla_filt.Columns("total_pulgadas").SetOrdinal(6)
            tabla_filt.Columns("pulgadas_soldadas").SetOrdinal(7)
            tabla_filt.Columns("pulgadas_pdtes").SetOrdinal(8)
            tabla_filt.Columns("proporcion_soldado").SetOrdinal(9)
            tabla_filt.Columns("cod_prueba").SetOrdinal(10)
            tabla_filt.Columns("presion").SetOrdinal(11)
            tabla_filt.Columns("categoria").SetOrdinal(12)
            tabla_filt.Columns("Diseño").SetOrdinal(13)
            tabla_filt.Columns("Aprobado").SetOrdinal(14)
            tabla_filt.Columns("Fin mecanico previsto").SetOrdinal(15)
            tabla_filt.Columns("Fin_mecanico").SetOrdinal(16)
            tabla_filt.Columns("emitidas_SOLVIREL_A").SetOrdinal(17)
            tabla_filt.Columns("emitidas_SOLVIREL_B").SetOrdinal(18)
            tabla_filt.Columns("corregidas_SOLVIREL_A").SetOrdinal(19)
            tabla_filt.Columns("corregidas_SOLVIREL_B").SetOrdinal(20)
            tabla_filt.Columns("Entrega_cliente_Dosier").SetOrdinal(21)
            tabla_filt.Columns("emitidas_CLIENTE_A").SetOrdinal(22)
            tabla_filt.Columns("emitidas_CLIENTE_B").SetOrdinal(23)
            tabla_filt.Columns("corregidas_CLIENTE_A").SetOrdinal(24)
            tabla_filt.Columns("corregidas_CLIENTE_B").SetOrdinal(25)
            tabla_filt.Columns("Autorizado").SetOrdinal(26)
            tabla_filt.Columns("Endiscado").SetOrdinal(27)
            tabla_filt.Columns("Realizado").SetOrdinal(28)
            tabla_filt.Columns("Rearmado").SetOrdinal(29)
            tabla_filt.Columns("avance_traceado").SetOrdinal(30)
            tabla_filt.Columns("metros_totales").SetOrdinal(31)
            tabla_filt.Columns("metros_montados").SetOrdinal(32)
            tabla_filt.Columns("metros_pendientes").SetOrdinal(33)
            tabla_filt.Columns("avance_aislamiento").SetOrdinal(34)
            tabla_filt.Columns("avance_pintura").SetOrdinal(35)
            tabla_filt.Columns("Aceptado").SetOrdinal(36)
            tabla_filt.Columns("notas").SetOrdinal(37)
            Dim res2 As New DataTable
            ' This second summary keeps the query's own columns and order, and it goes into a
            ' separate DataSet from the filtered one.
            res2 = funciones.Consulta_datatable(funciones.consulta_resumen_circuitos(2, False))
            Dim ds As New DataSet()
            ds.Tables.Add(res2)
            ' The day-month-year stamp makes reports from different days get different file names.
            Dim fecha As String = Now.ToString("dd-MM-yyyy")
            ' The formatter takes the form's subject, auth id and client id.
            Dim ex As New Formatos_Excel(CStr(formulario._asunto), formulario._auth_id, formulario._id_cliente)
            Dim ds_filt As New DataSet()
            ds_filt.Tables.Add(tabla_filt)
            ' The filtered, reordered table comes before the type-2 summary in the argument order.
            ex.excel_resumen_circuitos("Informe_Circuitos_Prueba_P70_" & fecha, ds_filt, ds)
        End Function
    End Class

    ''' <summary>
    ''' Identifies which kind of record a grid is showing.
    ''' </summary>
    Public Enum ModoGrid
        Circuitos
        Isometricos
        Spools
        Uniones
        Materiales
        ''' <summary>
        ''' Sin_seleccion has the same underlying value as Circuitos, so any test for Sin_seleccion
        ''' is also true for Circuitos.
        ''' </summary>
        Sin_seleccion = Circuitos
    End Enum
End Class
