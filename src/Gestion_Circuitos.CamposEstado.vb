' Declares the form's shared state for the circuit, activity, card and summary areas: lookup
' tables keyed by stage id, family name, card name or circuit id, tooltips, flags and remembered
' ids. Some remembered ids start at -1 and others at 0, so code that compares against them must
' expect each field's own starting value. The string-keyed card and KPI dictionaries compare keys
' without regard to letter case.
Imports System.Collections.Generic
Imports System.Data.DataRowExtensions
Imports System.Data.SqlClient.SqlDataReader
Imports System.Data.SqlClient.SqlParameter
Imports System.Runtime.CompilerServices
Imports MySqlConnector
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Imports System.Data.SqlClient

Partial Public Class Gestion_Circuitos

#Region "Carga  Circuitos"

    ''' <summary>
    ''' Starts at -1, the same value the existing comment on _conteosCacheId gives for "none yet".
    ''' </summary>
    Private _fichaUnificadaId As Integer = -1
    Private _botonEtapa As New Dictionary(Of Integer, Button)()
    Private _fechaEtapa As New Dictionary(Of Integer, Label)()
    Private _etapas As New List(Of CircuitoFechasCatalogo.Etapa)()
    Private _marcoFamilia As New Dictionary(Of String, GroupBox)()
    ''' <summary>
    ''' Each family name maps to an integer array. No length is fixed here, so the size is whatever
    ''' the code that fills it creates.
    ''' </summary>
    Private _avanceFamilia As New Dictionary(Of String, Integer())()
    ''' <summary>
    ''' Starting stage-button width in pixels.
    ''' </summary>
    Private _anchoBotonEtapa As Integer = 120
    Private _ayudaCircuito As New ToolTip()

#End Region

#Region "Carga Actividad"
    Private _repartoActividadHecho As Boolean = False
    Private _modoGrid As ModoGrid = ModoGrid.Circuitos
    ''' <summary>
    ''' The union filter starts as the value returned by FiltroUniones.Todas().
    ''' </summary>
    Private _filtroUniones As CircuitoDetalleConsultas.FiltroUniones = CircuitoDetalleConsultas.FiltroUniones.Todas()
    Private _ocultarSinEnd As Boolean = False

#Region "TARJETAS"
    ''' <summary>
    ''' Keys ignore case, so card names that differ only in letter case share one entry here and in
    ''' _tarjetas.
    ''' </summary>
    Private _destinoTarjeta As New Dictionary(Of String, DestinoTarjeta)(StringComparer.OrdinalIgnoreCase)
    Private _tarjetas As New Dictionary(Of String, Panel)(StringComparer.OrdinalIgnoreCase)
    Private _contadoresPedidos As Integer = 0
    ' Circuito de la cuenta en caché (-1 = ninguno aún).
    Private _conteosCacheId As Integer = -1
    Private _materialesPedidos As Integer = 0
    Private _idCircuitoMateriales As Integer = 0
    Private _tipIso As New ToolTip()
    Private _tipDdcc As New ToolTip()
    ''' <summary>
    ''' Starts at -1, unlike _idCircuitoMateriales, which starts at 0.
    ''' </summary>
    Private _idCircuitoDdccCargado As Integer = -1
#End Region

#Region "Resumen del circuito encarado"
    ' Cabeceras de kpi del resumen del circuito encarado
    Private _kpis As New Dictionary(Of String, Label)(StringComparer.OrdinalIgnoreCase)
    ' Pulgadas de cada circuito por id de circuito
    Private _pulgadasCircuito As New Dictionary(Of Integer, Double())()
    Private _resumenGlobalOcupado As Boolean = False
#End Region

#End Region


End Class
