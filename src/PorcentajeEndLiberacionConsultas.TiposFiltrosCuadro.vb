' Holds the quick-filter loader for END marking and the data carriers that the END release queries
' and screens pass between each other. CargarFiltroRapidoMarcajeEnd turns an asunto id and a
' FiltroMarcajeEnd into SQL through SqlListaFiltroRapidoMarcajeEnd and runs it with
' EjecutarConsulta. FiltroMarcajeEnd carries the header, sidebar and detail selections, and its
' copy methods derive narrower or wider variants of the same filter for panel refreshes. The
' remaining classes and structures hold per-union, quota, accumulation and release-table results.
Partial Public Module PorcentajeEndLiberacionConsultas

#Region "Filtrado Rapido Marcaje END"
    ''' <summary>
    ''' Returns an empty DataTable without touching the database when idAsunto is zero or negative.
    ''' Otherwise it builds the SQL from all four arguments and executes it, and any failure is
    ''' rethrown as InvalidOperationException with the original exception kept as inner.
    ''' </summary>
    Public Function CargarFiltroRapidoMarcajeEnd(idAsunto As Integer,
                                                 f As FiltroMarcajeEnd,
                                                 codEnd As String,
                                                 estadoEnd As String) As DataTable
        If idAsunto <= 0 Then Return New DataTable()
        Try
            Dim sql = SqlListaFiltroRapidoMarcajeEnd(idAsunto, f, codEnd, estadoEnd)
            ' The command callback adds no parameters, so the statement from
            ' SqlListaFiltroRapidoMarcajeEnd is executed exactly as built.
            Return EjecutarConsulta(sql, Sub(cmd)
                                        End Sub, 0)
        Catch ex As Exception
            ' Callers catch a single exception type whose message starts with the quick-filter
            ' prefix followed by the original message, while the inner exception keeps the
            ' original stack.
            Throw New InvalidOperationException("Error filtro rápido marcaje END: " & ex.Message, ex)
        End Try
    End Function


#End Region

#Region "Cargar Informes END Areas"

    ''' <summary>Portador compartido por las cargas batch que devuelven una fila por unión.</summary>
    Public Class PortadorBatchAsuntoInfo
        Public IdUnion As Integer
        ''' <summary>
        ''' The string fields start as empty strings rather than Nothing, so a new carrier that has
        ''' not been filled can be concatenated or compared without null checks.
        ''' </summary>
        Public CodUnion As String = ""
        Public CodIsometrico As String = ""
        Public CodEnd As String = ""
        Public TieneRemesa As Boolean
        Public CodRemesa As String = ""
        Public TieneInforme As Boolean
        Public CodInforme As String = ""
        Public InformeRechazado As Boolean
        Public Liberado As Boolean
        ''' <summary>END sin informe y con rellenado OK: no exige marcaje con informe, pero cuenta como aprobada.</summary>
        Public OkSinInforme As Boolean
    End Class

    ''' <summary>Resumen global del bloque cupo END a nivel asunto/unidad/tipo rellenado.
    ''' Los totales globales se consultan sin filtros de pantalla, salvo Asunto y UT para calcular correctamente los porcentajes.</summary>
    Public Structure CupoGlobalEndUnidad
        ''' <summary>
        ''' Because this is a structure, its fields cannot have initializers, so CodEnd and
        ''' CodUnidad stay Nothing until assigned, unlike the class carriers in this module that
        ''' default to "".
        ''' </summary>
        Public CodEnd As String
        Public CodUnidad As String
        Public Porcentaje As Decimal
        Public TotalUniones As Integer
        Public Producidas As Integer
        Public Marcadas As Integer
        Public ReqSegunProduccion As Integer
        Public ReqMaximo As Integer

        ''' <summary>
        ''' Requires a positive requirement. For example, ReqSegunProduccion 3 with Marcadas 3 gives
        ''' True, but ReqSegunProduccion 0 with Marcadas 5 gives False. ReqMaximo is not consulted.
        ''' </summary>
        Public Function CupoSegunProduccionCumplido() As Boolean
            Return ReqSegunProduccion > 0 AndAlso Marcadas >= ReqSegunProduccion
        End Function
    End Structure

    ''' <summary>Acumulador de consolidación batch a nivel Rx/informe para un ámbito concreto.</summary>
    Private Class ConsolidacionBatchRxAmbito
        Public IdContratoUnidad As Integer
        Public IdEnd As Integer
        Public IdSoldador As Integer
        Public IdWps As Integer
        Public PctRegla As Decimal
        Public PctBatch As Decimal
        ''' <summary>
        ''' The set uses case-insensitive ordinal comparison, so batch numbers "b12" and "B12" count
        ''' as one entry when accumulating an ámbito.
        ''' </summary>
        Public Batches As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    End Class

    ''' <summary>Filtro para seleccionar END candidatos al marcaje (#NUEVODISEÑO).</summary>
    Public NotInheritable Class FiltroMarcajeEnd
        Public Property IdAsunto As Integer
        Public Property IdContratoUnidad As Integer
        Public Property NombreTecnico As String = ""
        ''' <summary>Campo de trabajo del header: CAMPO, TALLER o vacío cuando se trabaja por circuito.</summary>
        Public Property CampoTaller As String = ""
        Public Property VerCircuitos As Boolean
        Public Property VerIsometricos As Boolean
        ''' <summary>
        ''' This is the only Boolean in the filter that defaults to True. A filter created without
        ''' setting it therefore has FiltroConjunto enabled.
        ''' </summary>
        Public Property FiltroConjunto As Boolean = True
        Public Property CodIsometrico As String = ""
        Public Property CodCircuito As String = ""
        Public Property CodLinea As String = ""
        Public Property CodEspecificacion As String = ""
        Public Property CodTipoUnion As String = ""
        Public Property CodZona As String = ""
        Public Property CodDiametro As String = ""
        Public Property CodEnd As String = ""
        Public Property BatchNo As String = ""
        Public Property BatchIgnorarFiltrosGenerales As Boolean
        Public Property SoloConProduccion As Boolean
        Public Property FiltrarFechaProduccion As Boolean
        ''' <summary>
        ''' Defaults to DateTime.MinValue when never assigned. The copy methods carry it along
        ''' regardless of FiltrarFechaProduccion.
        ''' </summary>
        Public Property FechaProduccion As DateTime
        ''' <summary>Remesa de liberación seleccionada en la vista Rel U-Remesa Liber (filtro aislado del resto).</summary>
        Public Property IdEndRemesaFiltro As Integer
        ''' <summary>Informe de revisión (MasterEndsComentarios) seleccionado en la vista Rel U-Revision END.</summary>
        Public Property IdEndInformeFiltro As Integer
        ''' <summary>Un ámbito del pivot Calidad por remesa+informe (Area/Tramo, Isometrico, Linea, Esp, Tipo Union).</summary>
        Public Property IdAlcanceFiltro As Integer
        ''' <summary>Si está activo, remesa/informe/alcance se combinan con asunto y unidad pero ignoran el resto de filtros generales.</summary>
        Public Property RemesaInformeIgnorarFiltrosGenerales As Boolean
        ''' <summary>Lista completa (actualización masiva / export) sin tope de aproximadamente 1000 filas.</summary>
        Public Property SinLimiteFilas As Boolean

        Public ReadOnly Property TieneFiltroRemesaInformeDetalle As Boolean
            Get
                ' Each of the three detail ids counts as selected only when it is positive. Zero,
                ' the default, and negative values mean no remesa, informe or alcance selection.
                Return IdEndRemesaFiltro > 0 OrElse IdEndInformeFiltro > 0 OrElse IdAlcanceFiltro > 0
            End Get
        End Property

        Public ReadOnly Property TieneFiltroCalidad As Boolean
            Get
                ' True if the unit id is positive, either circuit flag is set, or the technician,
                ' field/shop or circuit code holds non-whitespace text. Isometric, line,
                ' specification, union type, zone, diameter, END code and batch do not affect this
                ' result.
                Return IdContratoUnidad > 0 OrElse
                    Not String.IsNullOrWhiteSpace(NombreTecnico) OrElse
                    Not String.IsNullOrWhiteSpace(CampoTaller) OrElse
                    VerCircuitos OrElse
                    VerIsometricos OrElse
                    Not String.IsNullOrWhiteSpace(CodCircuito)
            End Get
        End Property

        ''' <summary>Copia de contexto sin END concreto, para refrescos completos de paneles.</summary>
        Public Function CopiaParaRefreshAccionMarcaje() As FiltroMarcajeEnd
            ' Starts from CopiaSinCodEnd and then zeroes the three detail ids, so
            ' TieneFiltroRemesaInformeDetalle is False on the result.
            ' RemesaInformeIgnorarFiltrosGenerales and SinLimiteFilas keep their values.
            Dim copia = CopiaSinCodEnd()
            copia.IdEndInformeFiltro = 0
            copia.IdEndRemesaFiltro = 0
            copia.IdAlcanceFiltro = 0
            Return copia
        End Function

        ''' <summary>Copia sin END concreto para paneles y totales de acciones de marcaje.</summary>
        Public Function CopiaSinCodEnd() As FiltroMarcajeEnd
            ' Copies every settable property one by one, with CodEnd forced to "". A property
            ' added to the class must also be added here and in CopiaAmbitoSuperiorMarcaje, or the
            ' copies will silently fall back to its default. The two read-only properties are
            ' recomputed on the copy rather than copied.
            Return New FiltroMarcajeEnd With {
                .IdAsunto = Me.IdAsunto,
                .IdContratoUnidad = Me.IdContratoUnidad,
                .NombreTecnico = Me.NombreTecnico,
                .CampoTaller = Me.CampoTaller,
                .VerCircuitos = Me.VerCircuitos,
                .VerIsometricos = Me.VerIsometricos,
                .FiltroConjunto = Me.FiltroConjunto,
                .CodIsometrico = Me.CodIsometrico,
                .CodCircuito = Me.CodCircuito,
                .CodLinea = Me.CodLinea,
                .CodEspecificacion = Me.CodEspecificacion,
                .CodTipoUnion = Me.CodTipoUnion,
                .CodZona = Me.CodZona,
                .CodDiametro = Me.CodDiametro,
                .CodEnd = "",
                .BatchNo = Me.BatchNo,
                .BatchIgnorarFiltrosGenerales = Me.BatchIgnorarFiltrosGenerales,
                .SoloConProduccion = Me.SoloConProduccion,
                .FiltrarFechaProduccion = Me.FiltrarFechaProduccion,
                .FechaProduccion = Me.FechaProduccion,
                .IdEndRemesaFiltro = Me.IdEndRemesaFiltro,
                .IdEndInformeFiltro = Me.IdEndInformeFiltro,
                .IdAlcanceFiltro = Me.IdAlcanceFiltro,
                .RemesaInformeIgnorarFiltrosGenerales = Me.RemesaInformeIgnorarFiltrosGenerales,
                .SinLimiteFilas = Me.SinLimiteFilas
            }
        End Function

        ''' <summary>
        ''' Same field-by-field copy as CopiaSinCodEnd, but here CodEnd is kept and CampoTaller is
        ''' cleared. For example, a filter with CampoTaller "CAMPO" and no other quality criteria
        ''' gives a copy whose TieneFiltroCalidad is False.
        ''' </summary>
        Public Function CopiaAmbitoSuperiorMarcaje() As FiltroMarcajeEnd
            Return New FiltroMarcajeEnd With {
                .IdAsunto = Me.IdAsunto,
                .IdContratoUnidad = Me.IdContratoUnidad,
                .NombreTecnico = Me.NombreTecnico,
                .CampoTaller = "",
                .VerCircuitos = Me.VerCircuitos,
                .VerIsometricos = Me.VerIsometricos,
                .FiltroConjunto = Me.FiltroConjunto,
                .CodIsometrico = Me.CodIsometrico,
                .CodCircuito = Me.CodCircuito,
                .CodLinea = Me.CodLinea,
                .CodEspecificacion = Me.CodEspecificacion,
                .CodTipoUnion = Me.CodTipoUnion,
                .CodZona = Me.CodZona,
                .CodDiametro = Me.CodDiametro,
                .CodEnd = Me.CodEnd,
                .BatchNo = Me.BatchNo,
                .BatchIgnorarFiltrosGenerales = Me.BatchIgnorarFiltrosGenerales,
                .SoloConProduccion = Me.SoloConProduccion,
                .FiltrarFechaProduccion = Me.FiltrarFechaProduccion,
                .FechaProduccion = Me.FechaProduccion,
                .IdEndRemesaFiltro = Me.IdEndRemesaFiltro,
                .IdEndInformeFiltro = Me.IdEndInformeFiltro,
                .IdAlcanceFiltro = Me.IdAlcanceFiltro,
                .RemesaInformeIgnorarFiltrosGenerales = Me.RemesaInformeIgnorarFiltrosGenerales,
                .SinLimiteFilas = Me.SinLimiteFilas
            }
        End Function
    End Class

    ''' <summary>Informe revisado derivado de la selección actual, agrupado por id_informe.</summary>
    Public NotInheritable Class InformeHomologoMarcaje
        Public Property IdInforme As Integer
        Public Property CodInforme As String = ""
        Public Property NUniones As Integer
    End Class

    ''' <summary>Filtro jerárquico para informes END Areas (header + sidebar).</summary>
    Public NotInheritable Class FiltroInformeEndAreas
        ''' <summary>
        ''' IdCircuito and CodCircuito are stored independently, and nothing in this class keeps
        ''' them consistent with each other.
        ''' </summary>
        Public Property IdAsunto As Integer
        Public Property IdContratoUnidad As Integer
        Public Property IdCircuito As Integer
        Public Property CodCircuito As String = ""
        Public Property NombreTecnico As String = ""
        Public Property CampoTaller As String = ""
        Public Property CodEnd As String = ""
        Public Property CodIsometrico As String = ""
        Public Property CodLinea As String = ""
        Public Property CodEspecificacion As String = ""
        Public Property CodTipoUnion As String = ""
        Public Property CodZona As String = ""
        Public Property CodDiametro As String = ""
        ''' <summary>Ámbito de campo/taller guardado en estado (SEPARADO o TOTAL) para re-ejecutar la carga sin desplegable.</summary>
        Public Property AmbitoCampoTaller As String = "SEPARADO"
    End Class

    ''' <summary>
    ''' All counters default to 0 and are plain stored values. Nothing here derives
    ''' EnsayosPendientes from requeridos minus realizados, or PendCampo and PendTaller from their
    ''' Req counterparts.
    ''' </summary>
    Public NotInheritable Class ResumenCuadroLiberacionEnd
        Public Property UnionesConRegla As Integer
        Public Property UnionesSinRegla As Integer
        Public Property EnsayosRequeridos As Integer
        Public Property EnsayosRealizados As Integer
        Public Property EnsayosPendientes As Integer
        Public Property ReqCampo As Integer
        Public Property ReqTaller As Integer
        Public Property PendCampo As Integer
        Public Property PendTaller As Integer
    End Class

    Public NotInheritable Class CuadroLiberacionEndDatos
        Public Property Detalle As DataTable
        Public Property PivotAmbito As DataTable
        Public Property ResumenEnd As DataTable
        Public Property SinRegla As DataTable
        Public Property Resumen As ResumenCuadroLiberacionEnd
        Public Property CodEnds As List(Of String)
        Public Property Combinaciones As DataTable
        ''' <summary>
        ''' A new bundle starts at pivot ámbito "AREA" and drill level "PROYECTO", and OrigenCarga
        ''' starts empty.
        ''' </summary>
        Public Property AmbitoPivot As String = "AREA"
        Public Property NivelDrill As String = "PROYECTO"
        Public Property Analisis As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd
        ''' <summary>
        ''' Informe has no storage of its own. Getting it returns PivotAmbito and setting it
        ''' replaces PivotAmbito, so the two names always refer to the same table.
        ''' </summary>
        Public Property Informe As DataTable
            Get
                Return PivotAmbito
            End Get
            Set(value As DataTable)
                PivotAmbito = value
            End Set
        End Property
        Public Property OrigenCarga As String = ""
    End Class

    Partial Public NotInheritable Class InfoDimensionUnion
        Public Property CodArea As String = ""
        Public Property CodCircuito As String = ""
        Public Property NombreTecnico As String = ""

        ''' <summary>
        ''' The parameterless constructor starts CampoTaller as an empty string, matching the
        ''' empty-string defaults of the three properties above.
        ''' </summary>
        Public Sub New()
            CampoTaller = ""
        End Sub
    End Class

#End Region
End Module
