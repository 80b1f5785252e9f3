' Holds the shared settings and state for importing a client's data files into staging and control
' tables. These include table and column names, batch sizes, timeouts and retry limits, and public
' option flags for the ID-control step run after phase 1. File types WDUMP, SDUMP and FJDUMP are
' told apart by a normalized code, and WDUMP is the fallback whenever the code is blank. Changing
' that code clears the resolved type id and the cached control-table names, so they are resolved
' again for the new type. The constructor binds the object to one connection, matter and client,
' and EjecutarConAutoCierreSuspendido runs work with that connection held open.
Imports System.Data.OleDb
Imports Renci.SshNet

Imports System.Net.Mail



Partial Public Class importacion_datos_cliente

    Private Const TablaCampos As String = "dodoM_import_diccionario"
    Private Const TablaFichero As String = "dodoM_import_ficheros"
    Private Const TablaTiposFichero As String = "DodoM_import_tipos_fichero"
    Private Const ColTipoFichero As String = "id_tipo_fichero"
    ''' <summary>
    ''' WDUMP is the default file-type code: both the field initializer and the property getter and
    ''' setter fall back to it when no usable code is given.
    ''' </summary>
    Private Const CodTipoFicheroWdump As String = "WDUMP"
    Private Const CodTipoFicheroSdump As String = "SDUMP"
    Private Const CodTipoFicheroFjdump As String = "FJDUMP"
    ''' <summary>
    ''' Fixed matter id checked by EsAsuntoPilotoSdump against _asunto.
    ''' </summary>
    Private Const IdAsuntoPilotoSdump As Integer = 170380
    Private _codTipoFicheroImportacion As String = CodTipoFicheroWdump
    ''' <summary>
    ''' A value of -1 means the type id for the current file-type code has not been resolved yet,
    ''' and the CodTipoFicheroImportacion setter puts it back to -1 whenever the code changes.
    ''' </summary>
    Private _idTipoFicheroImportacion As Integer = -1
    Private Const TablaDesgloseLegacy As String = "LorneRel_desglose_fichero_csv"
    Private Const TablaAsuntos As String = "asuntos"
    Private Const TablaConflictosTemporales As String = "DodoM_import_conflictos_temporales"
    Private Const TablaDmlClasificacionCache As String = "DodoM_import_dml_clasificacion_cache"
    Private Const ColAsuntoCodigo As String = "asunto"
    Private Const TablaDesgloseValoresLegacy As String = "LorneRel_desglose_valores_csv"
    ''' <summary>
    ''' These two names, together with the flag below, form a cache that the
    ''' CodTipoFicheroImportacion setter empties and marks uninitialized on every type change.
    ''' </summary>
    Private _tablaControlCsvCache As String = ""
    Private _tablaControlIdsCache As String = ""
    Private _tablasControlCacheInicializada As Boolean = False
    Private Const ColValoresIdDesglose As String = "id_desglose"
    Private Const ColAliasNumLineaDesdeDesglose As String = "__ep_num_linea"
    Private Const ColFicheroHash As String = "hash_fichero"
    Private Const ColFicheroTamano As String = "tamano"
    Private Const ColFicheroNombre As String = "cod_fichero_csv"
    Private Const ColFicheroNombreLegacy As String = "nombre_fichero"
    Private Const ColIdAsunto As String = "id_asunto"
    Private Const ColFicheroEstadoFase1Staging As String = "estado_fase1_staging"
    Private Const EstadoFase1FicheroRegistrado As String = "REGISTRADO"
    Private Const EstadoFase1DesgloseCompletado As String = "DESGLOSE_COMPLETADO"
    '''<summary>Fase-1 ya materializada en tablas <c>dodoM_import_*</c> (emparejamiento OK con el canónico).</summary>
    Private Const EstadoFase1StagingCompletado As String = "STAGING_COMPLETADO"
    Private Const ColCatalogoTipoDato As String = "tipo_dato"
    Private Const ColCatalogoFormato As String = "formato"
    Private Const ColCatalogoCampoTablaIds As String = "campo_tabla_ids"
    Private Const ColCatalogoColumnaDestino As String = "col_dt_id"
    Private Const ColCatalogoFiltroCampo1 As String = "col_or_id_aux1"
    Private Const ColCatalogoFiltroRefCampo As String = "col_dt_id_aux1"
    Private Const ColCatalogoOrdenResolucion As String = "orden_resolucion"
    Private Const ColCatalogoModoDml As String = "modo_dml"
    Private Const ColCatalogoIdEtapaDestino As String = "id_etapa_destino"
    Private Const ModoDmlFechaEtapa As String = "FECHA_ETAPA"
    Private Const CabeceraTestpackNo As String = "Testpack No"
    Private Const TablaDestinoTramosFechas As String = "DodoM_tramos_fechas_datos"
    Private Const TablaDestinoCircuitosFechas As String = "DodoM_circuitos_fechas_datos"
    Private Const TipoConflictoTramoDuplicadoBd As String = "TRAMO_DUPLICADO_BD"
    Private Const ColRevisionStatusWdump As String = "Revision_Status"
    Private Const TipoConflictoRevisionCancelada As String = "REVISION_CANCELADA"
    Private Const TipoConflictoUnionEliminadaBd As String = "UNION_ELIMINADA_BD"
    ''' <summary>
    ''' Field separator for the import file, starting as a semicolon.
    ''' </summary>
    Private _separadorFicheroImportacion As Char = ";"c

    Private ReadOnly Property TablaDesglose As String
        Get
            ' Every read delegates to ObtenerTablaControlCsvActiva with a Nothing argument, so the
            ' name returned follows whatever that method resolves at the time of the call.
            Return ObtenerTablaControlCsvActiva(Nothing)
        End Get
    End Property

    Private ReadOnly Property TablaDesgloseValores As String
        Get
            ' Same pattern as TablaDesglose, but for the ID-control table, through
            ' ObtenerTablaControlIdsActiva.
            Return ObtenerTablaControlIdsActiva(Nothing)
        End Get
    End Property

    Public Shared Function EsRevisionStatusCanceladaLorneRel(revisionStatus As String) As Boolean
        ' A Nothing input becomes an empty string before trimming, so the method returns False
        ' rather than throwing.
        Dim rs = If(revisionStatus, "").Trim()
        ' Both the British and American spellings match, ignoring case and surrounding spaces, so
        ' " CANCELED " and "cancelled" both give True.
        Return String.Equals(rs, "Cancelled", System.StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(rs, "Canceled", System.StringComparison.OrdinalIgnoreCase)
    End Function
    Public Overloads Function EsTipoFicheroSdumpImportacion() As Boolean
        ' The comparison goes through the property getter, so a blank stored code counts as WDUMP
        ' and this returns False.
        Return String.Equals(Me.CodTipoFicheroImportacion, CodTipoFicheroSdump, System.StringComparison.OrdinalIgnoreCase)
    End Function
    Public Overloads Function EsTipoFicheroFjdumpImportacion() As Boolean
        Return String.Equals(Me.CodTipoFicheroImportacion, CodTipoFicheroFjdump, System.StringComparison.OrdinalIgnoreCase)
    End Function
    Public Function EsAsuntoPilotoSdump() As Boolean
        Return Me._asunto = IdAsuntoPilotoSdump
    End Function
    Public Function EsAsuntoPilotoFjdump() As Boolean
        Return Me._asunto = IdAsuntoPilotoSdump
    End Function
    Public Property CodTipoFicheroImportacion As String
        Get
            ' A blank or Nothing backing field reads as WDUMP, so callers never see an empty code.
            If Not String.IsNullOrWhiteSpace(Me._codTipoFicheroImportacion) Then
                Return Me._codTipoFicheroImportacion
            End If

            Return CodTipoFicheroWdump
        End Get
        Set(value As String)
            ' The incoming value is normalized before use: blank or Nothing becomes WDUMP, and
            ' anything else is trimmed and upper-cased invariantly, so " sdump " is stored as
            ' "SDUMP".
            Dim nuevoCodigo = If(String.IsNullOrWhiteSpace(value), CodTipoFicheroWdump, value.Trim().ToUpperInvariant())
            ' Caches are dropped only on a real change, compared case-insensitively against the
            ' getter. With nothing stored (reads as WDUMP), setting "wdump" leaves everything
            ' untouched, while setting "SDUMP" resets the type id and both cached table names.
            If Not String.Equals(Me.CodTipoFicheroImportacion, nuevoCodigo, StringComparison.OrdinalIgnoreCase) Then
                Me._codTipoFicheroImportacion = nuevoCodigo
                Me._idTipoFicheroImportacion = -1
                Me._tablasControlCacheInicializada = False
                Me._tablaControlCsvCache = ""
                Me._tablaControlIdsCache = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds a string key that identifies a foreign-key resolution setting by its catalog field,
    ''' MySQL column and target lookup fields, so equal settings give equal keys.
    ''' </summary>
    Private Shared Function ClaveConfigResolucionFkValores(c As ConfigResolucionFkValores) As String
        Dim clave As String
        Dim dest As LorneRelMapeoCampoDestino = c.Dest
        ' Without a destination mapping the key is the empty string, so every such setting shares
        ' a single key.
        If dest Is Nothing Then
            clave = ""
        Else
            ' The seven trimmed parts are joined with ChrW(1), a character unlikely to occur in
            ' names, so part boundaries stay distinct: "ab" followed by "" gives "ab" & ChrW(1) &
            ' "", which differs from "a" & ChrW(1) & "b". Nothing parts count as empty.
            clave = If(c.CampoCatalogo, "").Trim() & ChrW(1) &
                    If(c.ColMysql, "").Trim() & ChrW(1) &
                    If(dest.TablaOrigen, "").Trim() & ChrW(1) &
                    If(dest.CampoLectura, "").Trim() & ChrW(1) &
                    If(dest.CampoId, "").Trim() & ChrW(1) &
                    If(dest.FiltroCampo1, "").Trim() & ChrW(1) &
                    If(dest.FiltroRefCampo, "").Trim()
        End If
        Return clave
    End Function

    Private Const ColFicheroId As String = "id_fichero_csv"
    Private Const ColDestinoNombreFicheroLegado As String = "nombre_fichero"
    Private Const TablaWmIsometricos As String = "gstpr_wm_isometricos"
    Private Const TablaWmTramos As String = "gstpr_wm_tramos"
    Private Const TablaWmUniones As String = "gstpr_wm_uniones"
    ' Procedimientos almacenados canónicos de precargas (mismo contrato en todos los asuntos).
    Private Const SpEstadosInicialesImport As String = "sp_importador_rellenar_estados_iniciales_pre"
    Private Const SpCaracteristicasGeneralesImport As String = "sp_importador_rellenar_caracteristicas_generales_pre"
    Private Const SpProduccionUnionesImport As String = "sp_importador_rellenar_produccion_union_pre"
    ''' <summary>
    ''' Built once per type by CrearAliasesCabeceraExcelCompanero and then shared by every instance.
    ''' </summary>
    Private Shared ReadOnly AliasesCabeceraExcelCompanero As Dictionary(Of String, String) = CrearAliasesCabeceraExcelCompanero()

    ' Líneas por lote al materializar el CSV en la tabla fija de líneas
    Private Const FilasPorLoteStaging As Integer = 80
    ''' <summary>
    ''' Batch sizes and SQL timeouts, in seconds, for the value, FK-update and control-table
    ''' synchronization steps.
    ''' </summary>
    Private Const FilasPorLoteValores As Integer = 400
    Private Const TamLoteUpdateFkSql As Integer = 800
    Private Const TimeoutSegundosUpdateFkSql As Integer = 180
    Private Const TimeoutSegundosControlIdsSql As Integer = 0
    Private Const TimeoutSegundosSincronizarControlCsvSql As Integer = 900
    ''' <summary>
    ''' Retry counts and waits in milliseconds for lock conflicts while synchronizing the CSV
    ''' control table and while running ID-control SQL.
    ''' </summary>
    Private Const MaxReintentosBloqueoSincronizarControlCsv As Integer = 4
    Private Const EsperaMsReintentoBloqueoSincronizarControlCsv As Integer = 1200
    Private Const MaxReintentosBloqueoControlIdsSql As Integer = 6
    Private Const EsperaMsReintentoBloqueoControlIdsSql As Integer = 1000
    Private Const TamLoteSentenciaMasivaControlIds As Long = 5000L
    Private Const FilasPorLoteSincronizarControlCsv As Integer = 3000
    Private Const ReintentarSubfaseValoresEnMemoriaSiFallaSql As Boolean = False
    Private Const MaxFilasCargaCompletaCacheFk As Integer = 50000
    Private Const ParametrosInCacheFkPorConsulta As Integer = 300
    ''' <summary>
    ''' Metadata caches keyed case-insensitively, so table or column names that differ only in
    ''' letter case share one entry.
    ''' </summary>
    Private ReadOnly _tablaTieneFeliminarCache As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _columnaDestinoCompatCache As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _tablaDestinoCompatCache As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _tipoDatoColumnaDestinoCache As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _existeColumnaEnTablaCache As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Unlike the metadata caches, this one compares keys case-sensitively, so values that differ
    ''' only in case are cached separately.
    ''' </summary>
    Private ReadOnly _cacheIdMaestraPorValor As New Dictionary(Of String, Object)(StringComparer.Ordinal)
    Private _idGrupoTuAsuntoCache As Integer? = Nothing
    ''' <summary>
    ''' Dedicated lock object for work on the temporary conflicts table.
    ''' </summary>
    Private ReadOnly _syncConflictosTemporales As New Object()

    Private _columnaIdDesgloseValoresResuelta As String


    Public _asunto As Integer
    Public _id_cliente As Integer
    Private _UltimoError As String = ""
    Public Property UltimoError() As String
        Get
            Return _UltimoError
        End Get
        Set(value As String)
            _UltimoError = value
        End Set
    End Property
    Private _AvisoUsuarioFase1YaMostrado As Boolean
    Public Property AvisoUsuarioFase1YaMostrado() As Boolean
        Get
            Return _AvisoUsuarioFase1YaMostrado
        End Get
        Set(value As Boolean)
            _AvisoUsuarioFase1YaMostrado = value
        End Set
    End Property
    Private _UltimoResumen As LorneRelResumenImportacion
    Public Property UltimoResumen() As LorneRelResumenImportacion
        Get
            Return _UltimoResumen
        End Get
        Set(value As LorneRelResumenImportacion)
            _UltimoResumen = value
        End Set
    End Property
    Private _UltimoSqlControlIdsGenerado As String = ""
    Public Property UltimoSqlControlIdsGenerado() As String
        Get
            Return _UltimoSqlControlIdsGenerado
        End Get
        Set(value As String)
            _UltimoSqlControlIdsGenerado = value
        End Set
    End Property
    ''' <summary>
    ''' Phase-1 follow-up options: whether the ID control runs, whether it only generates SQL, and
    ''' whether a failure blocks the import. By default it runs, executes and blocks.
    ''' </summary>
    Private _EjecutarControlIdsTrasFase1 As Boolean = True
    Public Property EjecutarControlIdsTrasFase1() As Boolean
        Get
            Return _EjecutarControlIdsTrasFase1
        End Get
        Set(value As Boolean)
            _EjecutarControlIdsTrasFase1 = value
        End Set
    End Property
    Private _SoloGenerarSqlControlIdsTrasFase1 As Boolean = False
    Public Property SoloGenerarSqlControlIdsTrasFase1() As Boolean
        Get
            Return _SoloGenerarSqlControlIdsTrasFase1
        End Get
        Set(value As Boolean)
            _SoloGenerarSqlControlIdsTrasFase1 = value
        End Set
    End Property
    Private _BloquearSiFallaControlIdsTrasFase1 As Boolean = True
    Public Property BloquearSiFallaControlIdsTrasFase1() As Boolean
        Get
            Return _BloquearSiFallaControlIdsTrasFase1
        End Get
        Set(value As Boolean)
            _BloquearSiFallaControlIdsTrasFase1 = value
        End Set
    End Property
    Private _ReejecutarControlIdsEnFicheroExistente As Boolean = False
    Public Property ReejecutarControlIdsEnFicheroExistente() As Boolean
        Get
            Return _ReejecutarControlIdsEnFicheroExistente
        End Get
        Set(value As Boolean)
            _ReejecutarControlIdsEnFicheroExistente = value
        End Set
    End Property
    Private _UltimoControlIdsTrasFase1Ok As Boolean = False
    Public Property UltimoControlIdsTrasFase1Ok() As Boolean
        Get
            Return _UltimoControlIdsTrasFase1Ok
        End Get
        Set(value As Boolean)
            _UltimoControlIdsTrasFase1Ok = value
        End Set
    End Property
    Private _InsertMaestrosControlIdsPendiente As Boolean = False
    Public Property InsertMaestrosControlIdsPendiente() As Boolean
        Get
            Return _InsertMaestrosControlIdsPendiente
        End Get
        Set(value As Boolean)
            _InsertMaestrosControlIdsPendiente = value
        End Set
    End Property

    ''' <summary>Compatibilidad: el INSERT de maestros desde el control es obligatorio (Opción A); no desactiva la consola.</summary>
    <Obsolete("Opción A: INSERT maestros obligatorio; use EjecutarControlIdsInsertMaestrosPorAsunto.")>
    Public Sub OmitirInsertMaestrosControlIdsPendiente()
        ' Only clears the pending flag and runs nothing else; the member is marked obsolete.
        InsertMaestrosControlIdsPendiente = False
    End Sub
    Private _UltimoInsertMaestrosControlIdsOk As Boolean = False
    Public Property UltimoInsertMaestrosControlIdsOk() As Boolean
        Get
            Return _UltimoInsertMaestrosControlIdsOk
        End Get
        Set(value As Boolean)
            _UltimoInsertMaestrosControlIdsOk = value
        End Set
    End Property
    Private _UsarNuevoProcesoControlIdsRapido As Boolean = True
    Public Property UsarNuevoProcesoControlIdsRapido() As Boolean
        Get
            Return _UsarNuevoProcesoControlIdsRapido
        End Get
        Set(value As Boolean)
            _UsarNuevoProcesoControlIdsRapido = value
        End Set
    End Property
    Private _PosponerInsertMaestrosControlIdsHastaConflictos As Boolean = True
    Public Property PosponerInsertMaestrosControlIdsHastaConflictos() As Boolean
        Get
            Return _PosponerInsertMaestrosControlIdsHastaConflictos
        End Get
        Set(value As Boolean)
            _PosponerInsertMaestrosControlIdsHastaConflictos = value
        End Set
    End Property
    Private _CrearFksTablasControl As Boolean = False
    Public Property CrearFksTablasControl() As Boolean
        Get
            Return _CrearFksTablasControl
        End Get
        Set(value As Boolean)
            _CrearFksTablasControl = value
        End Set
    End Property
    ''' <summary>
    ''' Instance-level timeout, starting from the class constant, that callers can override per
    ''' import.
    ''' </summary>
    Private _TimeoutSegundosControlIds As Integer = TimeoutSegundosControlIdsSql
    Public Property TimeoutSegundosControlIds() As Integer
        Get
            Return _TimeoutSegundosControlIds
        End Get
        Set(value As Integer)
            _TimeoutSegundosControlIds = value
        End Set
    End Property
    Private _TimeoutSegundosSincronizarControlCsv As Integer = TimeoutSegundosSincronizarControlCsvSql
    Public Property TimeoutSegundosSincronizarControlCsv() As Integer
        Get
            Return _TimeoutSegundosSincronizarControlCsv
        End Get
        Set(value As Integer)
            _TimeoutSegundosSincronizarControlCsv = value
        End Set
    End Property

    Private _UltimoIdFichero As Long = 0
    Public Property UltimoIdFichero() As Long
        Get
            Return _UltimoIdFichero
        End Get
        Set(value As Long)
            _UltimoIdFichero = value
        End Set
    End Property
    Private Const CharsetComparacionImportacion As String = "latin1"
    Private Const TablaCompaneroCargas As String = "DodoM_import_companero_cargas"
    Private Const ColCompaneroCargaId As String = "id_companero_carga"
    Private Const ColCompaneroFilaId As String = "id_companero_fila"
    Private Const ColCompaneroNumLinea As String = "num_linea_excel"
    Private Const ColCompaneroMatchEstado As String = "match_estado"
    Private Const HojaExcelCompaneroPorDefecto As String = "WDUMP"
    Private Const FilasPorLoteCompaneroExcel As Integer = 250
    ''' <summary>
    ''' MySQL statement that strips STRICT_TRANS_TABLES and STRICT_ALL_TABLES from the session
    ''' sql_mode only. Without strict mode, MySQL adjusts out-of-range or invalid values with
    ''' warnings instead of rejecting the statement. Other connections keep their own mode.
    ''' </summary>
    Private Const SqlRelajarStrictSesion As String =
        "SET SESSION sql_mode = REPLACE(REPLACE(@@SESSION.sql_mode,'STRICT_TRANS_TABLES',''),'STRICT_ALL_TABLES','');"
    Private _strictRelajadoImportacion As Boolean = False
    Private _strictRelajadoConnId As Integer = -1
    Private Const TablaLogImportacion As String = "DodoM_import_log"
    ''' <summary>
    ''' Shared across all instances, with _logImportacionLock as its companion lock object.
    ''' </summary>
    Private Shared _logImportacionTablaOk As Boolean = False
    Private Shared ReadOnly _logImportacionLock As New Object()
    Private Shared ReadOnly ColumnasTipicasSdumpImportacion As String() = {
        "FABRICATED", "PAINTED", "ERECTED", "TO SITE", "Location Status", "Iso Rev No.", "Spool Rev No."}
    Private Shared ReadOnly ColumnasTipicasFjdumpImportacion As String() = {
        "BT No.", "Commissioning Package", "Flange Joint Status", "Joint Date", "Flange Batch No", "Control Inspection Report No"}
    ''' <summary>
    ''' Case-insensitive set of the three canonical id column names for isometrics, sections and
    ''' joints.
    ''' </summary>
    Private Shared ReadOnly ColumnasTablaIdsCanonicas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "id_isometrico", "id_tramo", "id_union"}
    ''' <summary>
    ''' Accepted date layouts: ISO with or without time (space or "T" separator, with or without
    ''' seconds), day-first with slashes, and abbreviated month names with a one- or two-digit day,
    ''' such as "5-Mar-2020" with "d-MMM-yyyy".
    ''' </summary>
    Private Shared ReadOnly FormatosFechaImportacionEquivalencia As String() = {
        "yyyy-MM-dd",
        "yyyy-MM-dd HH:mm:ss",
        "yyyy-MM-dd HH:mm",
        "yyyy-MM-ddTHH:mm:ss",
        "yyyy-MM-ddTHH:mm",
        "dd/MM/yyyy",
        "dd-MMM-yyyy",
        "d-MMM-yyyy"}

    Public Sub New(conexion As Conexion, ByVal asunto As String, ByVal auth_id As String, id_cliente As String)
        ' The connection is checked before any field is set, so a Nothing connection leaves no
        ' half-built object.
        If conexion Is Nothing Then
            Throw New ArgumentNullException(NameOf(conexion))
        End If

        _cnx = conexion
        ' The matter and client ids arrive as strings and are converted with CInt, which throws on
        ' non-numeric text such as "abc".
        _asunto = CInt(asunto)
        _auth_id = auth_id
        _id_cliente = CInt(id_cliente)
    End Sub

    ''' <summary>
    ''' Runs accion with the connection opened first and its automatic closing suspended, then
    ''' returns accion's result.
    ''' </summary>
    Public Function EjecutarConAutoCierreSuspendido(Of T)(accion As Func(Of T)) As T
        If accion Is Nothing Then
            Throw New ArgumentNullException(NameOf(accion))
        End If

        Try
            ' Opening comes before suspending auto-close. If opening fails, the message is kept in
            ' UltimoError and the exception is rethrown, so accion never runs.
            _cnx.AbrirConexion(True)
        Catch ex As Exception
            UltimoError = ex.Message
            Throw
        End Try

        ' The suspend call sits outside the Try, so the Finally resume runs only once the suspend
        ' has succeeded.
        _cnx.SuspenderAutoCierreConexion()
        Try
            Return accion()
        Finally
            ' Auto-close is resumed whether accion returns or throws, so an exception inside
            ' accion does not leave the connection pinned open.
            _cnx.ReanudarAutoCierreConexion()
        End Try
    End Function

End Class
