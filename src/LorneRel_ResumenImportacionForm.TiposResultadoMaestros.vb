' Declares private holder types for phase results, spool dates, template rows, joint fill data and
' fill results, and adds two button handlers that work through the shared importer _imp. The
' insert handler resolves the active import file id, makes the user clear any blocking conflicts
' through a companion dialog and asks for confirmation. It then runs master-table steps 2/7 to 7/7
' on a pool thread and reports the outcome in the phase-2 log and a message box. The baseline
' handler runs a client-control SQL script with the asunto id and a reference file id as
' parameters.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Globalization

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits System.Windows.Forms.Form

    Partial Private NotInheritable Class ResultadoFase1SegundoPlano
        Private _OmitirFase2 As Boolean
        Private _ResumenConciliacionControlIds As String
        Private _Preflight As LorneRelPreflightImportacionResultado

        ''' <summary>
        ''' Backed by the explicit field _OmitirFase2, so it reads False until set.
        ''' </summary>
        Public Property OmitirFase2 As Boolean
            Get
                Return _OmitirFase2
            End Get
            Set(value As Boolean)
                _OmitirFase2 = value
            End Set
        End Property

        Public Property ResumenConciliacionControlIds As String
            Get
                Return _ResumenConciliacionControlIds
            End Get
            Set(value As String)
                _ResumenConciliacionControlIds = value
            End Set
        End Property

        Public Property Preflight As LorneRelPreflightImportacionResultado
            Get
                Return _Preflight
            End Get
            Set(value As LorneRelPreflightImportacionResultado)
                _Preflight = value
            End Set
        End Property
    End Class

    Private NotInheritable Class ResultadoFase2SegundoPlano
        ''' <summary>
        ''' Ok and MensajeError are independent properties; nothing here keeps them consistent.
        ''' </summary>
        Public Property Ok As Boolean
        Public Property MensajeError As String
    End Class

    Private NotInheritable Class SpoolFechasExport
        Public Property IdTramo As Integer
        ''' <summary>
        ''' Nullable dates let a missing milestone stay Nothing instead of becoming a default Date
        ''' value.
        ''' </summary>
        Public Property FechaErected As Date?
        Public Property FechaWeldedBolt As Date?
        Public Property FechaSupported As Date?
        Public Property FechaToSite As Date?
        Public Property FechaFabricated As Date?
        Public Property FechaShipmentDate As Date?
    End Class

    Private NotInheritable Class FilaPlantillaErection
        ''' <summary>
        ''' The row number and each Col value are stored per row, so every row carries its own
        ''' column positions for the date cells.
        ''' </summary>
        Public Property FilaExcel As Integer
        Public Property IsoNumber As String
        Public Property SpoolNo As String
        Public Property ColToSite As Integer
        Public Property ColErected As Integer
        Public Property ColWeldedBolt As Integer
        Public Property ColSupported As Integer
        Public Property ColFabricated As Integer
        Public Property ColShipmentDate As Integer
    End Class

    Private NotInheritable Class ResultadoSolicitudSpools
        Public Sub New()
            ' Tablas starts as an empty list, so callers can add tables without a null check.
            Tablas = New List(Of DataTable)()
        End Sub

        Public Property Tablas As List(Of DataTable)
        Public Property IdEnvioLoteSpool As Long
        Public Property TotalSpools As Integer
    End Class

    Private NotInheritable Class AnalisisPlantillaErection
        Public Sub New()
            ' Filas is created empty here, but NoDevueltos is not and stays Nothing until
            ' assigned.
            Filas = New List(Of FilaPlantillaErection)()
        End Sub

        Public Property FilaCabecera As Integer
        Public Property Filas As List(Of FilaPlantillaErection)
        Public Property TotalEnPlantilla As Integer
        Public Property TotalNoDevueltos As Integer
        Public Property NoDevueltos As DataTable
    End Class

    Private NotInheritable Class ResultadoRellenoErection
        Public Property RutaSalida As String
        Public Property FilasRellenadas As Integer
        Public Property TotalEnPlantilla As Integer
        Public Property TotalNoDevueltos As Integer
    End Class

    Private NotInheritable Class DatoRellenoBridada
        Public Property IdUnion As Integer
        Public Property IsoNumber As String
        Public Property BtNo As String
        ''' <summary>
        ''' The joint date is held as text, not as a Date.
        ''' </summary>
        Public Property JointDate As String
        Public Property ReportNbr As String
        Public Property Jointer As String
        Public Property TagNbr As String
        Public Property TighteningToolId As String
    End Class

    Private NotInheritable Class ResultadoRellenoFlangeJoint
        Public Property RutaSalida As String
        Public Property FilasEscritas As Integer
    End Class

    Private NotInheritable Class ResultadoSolicitudBridadas
        Public Property Dataset As DataTable
        Public Property Total As Integer
        Public Property IdFicheroFjdump As Long
    End Class

    ' ── Re-ejecutar INSERT maestros (2/7–7/7) sin reimportar fichero ──
    Private Async Sub btnReejecutarInsertMaestros_Click(
        ByVal sender As System.Object, ByVal e As EventArgs) Handles btnReejecutarInsertMaestros.Click

        ' Without an importer the click does nothing and shows no message.
        If _imp Is Nothing Then Return
        Dim IdFicheroActual As Long = ResolverIdFicheroImportacionActivo()
        ' Zero and negative ids are both treated as no valid import file.
        If IdFicheroActual <= 0 Then
            MostrarMensajePrimerPlano("No hay id_fichero de importación válido.", "LorneRel — INSERT maestros",
                                      MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
            Return
        End If

        ' Blocking conflicts must be counted before any insert runs, because the inserts are
        ' refused while any remain.
        Dim totalBloq As Integer = _imp.ContarConflictosBloqueantesImportacion(IdFicheroActual)
        If totalBloq > 0 Then
            ' If the companion dialog returns False, the handler stops with no extra message.
            If Not LorneRel_CompaneroConflictosForm.MostrarAntesControlIdsInsert(_imp, IdFicheroActual, Me) Then Return
            ' The count is taken again because the dialog may have resolved some conflicts; for
            ' example, 3 before and 1 after still blocks.
            totalBloq = _imp.ContarConflictosBloqueantesImportacion(IdFicheroActual)
            If totalBloq > 0 Then
                MostrarMensajePrimerPlano(
                    "Quedan " & totalBloq.ToString(CultureInfo.InvariantCulture) &
                    " conflictos bloqueantes sin resolver. Resuélvalos antes de INSERT maestros.",
                    "LorneRel — INSERT maestros", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, Me)
                Return
            End If
        End If

        ' Any answer other than Yes, including closing the box, cancels before anything is
        ' changed.
        If MostrarMensajePrimerPlano(
            "Se ejecutarán los pasos 2/7-7/7 (INSERT/UPDATE en tablas maestras WM) sin reimportar el fichero." &
            vbCrLf & vbCrLf & "¿Continuar?",
            "Re-ejecutar INSERT maestros", MessageBoxButtons.YesNo, MessageBoxIcon.Question, Me) <> DialogResult.Yes Then Return

        ' The button is disabled before the await so a second click cannot start another run while
        ' this one is pending. The Finally block clears the wait cursor and calls ActualizarVista
        ' but does not set Enabled back.
        btnReejecutarInsertMaestros.Enabled = False
        Me.UseWaitCursor = True
        Try
            ' The inserts run on a pool thread so the form stays responsive. Nothing inside
            ' EjecutarControlIdsInsertMaestrosPorAsunto may touch controls.
            Dim ok As Boolean = Await Task.Run(Function() _imp.EjecutarControlIdsInsertMaestrosPorAsunto(IdFicheroActual, False, Nothing, Nothing))
            If ok Then
                AgregarLogFase2("Control IDs: INSERT maestros (2/7-7/7) re-ejecutado correctamente.")
                MostrarMensajePrimerPlano("INSERT maestros (2/7-7/7) completado.", "LorneRel",
                                          MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
            Else
                ' The fallback text is used only when UltimoError is Nothing.
                AgregarLogFase2("ERROR INSERT maestros: " & If(_imp.UltimoError, "Error desconocido."))
                MostrarMensajePrimerPlano(If(_imp.UltimoError, "No se pudo ejecutar INSERT maestros."), "LorneRel",
                                          MessageBoxButtons.OK, MessageBoxIcon.Exclamation, Me)
            End If
        Catch ex As Exception
            ' Exceptions thrown inside the Task.Run delegate resurface at the Await and are logged
            ' here like a failed result.
            AgregarLogFase2("ERROR INSERT maestros: " & ex.Message)
            MostrarMensajePrimerPlano("No se pudo ejecutar INSERT maestros: " & ex.Message, "LorneRel",
                                      MessageBoxButtons.OK, MessageBoxIcon.Hand, Me)
        Finally
            ' This runs on success, failure or exception, so the wait cursor is always cleared.
            Me.UseWaitCursor = False
            ActualizarVista()
        End Try
    End Sub

    ' ── Control cliente (baseline inicial) ───────────────────────────
    Private Async Sub btnClienteBaseline_Click(
        ByVal sender As System.Object, ByVal e As EventArgs) Handles btnClienteBaseline.Click

        If _imp Is Nothing Then
            Return
        End If
        Try
            Dim idFicheroRef As Long = ObtenerIdFicheroRefCliente()
            If idFicheroRef <= 0 Then
                ' A reference id of zero or below is replaced by 2, so a lookup returning 0 sends
                ' id_fichero_ref as "2".
                idFicheroRef = 2
            End If
            ' Keys compare case-insensitively, and values use the invariant culture, so an id such
            ' as 12345 becomes "12345" with no group separators.
            Dim paramsCliente As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"id_asunto", _imp._asunto.ToString(CultureInfo.InvariantCulture)},
                {"id_fichero_ref", idFicheroRef.ToString(CultureInfo.InvariantCulture)}
            }
            ' Awaiting the script lets any exception it raises reach the Catch below.
            Await EjecutarScriptControlClienteAsync(
                "baseline_inicial_fichero2_aceptadas_pre.sql",
                "Control cliente · Baseline inicial",
                paramsCliente)
        Catch ex As Exception
            ' Errors are shown to the user only; unlike the insert handler, nothing is written to
            ' the phase-2 log.
            MostrarMensajePrimerPlano("Error en baseline cliente: " & ex.Message,
                                      "Control cliente", MessageBoxButtons.OK, MessageBoxIcon.Hand, Me)
        End Try
    End Sub


End Class
