' Partial form class that shows an import summary and keeps its controls and dialogs from being
' touched after the user has closed it. A closed flag set in FormClosing, together with the
' disposal and window-handle checks, decides whether dialogs get this form as owner and whether
' the UI is restored after phase 1. Long queries open the connection only if needed and call
' SuspenderAutoCierreConexion, and they must be paired with the closing helper, which resumes
' auto-close and then closes. The constructor sets all state fields before InitializeComponent and
' uses an empty summary when given Nothing.
Partial Public Class LorneRel_ResumenImportacionForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A Nothing connection throws at once. An already open connection is reused instead of being
    ''' opened again. Pair each call with CerrarConexionConsultaLarga.
    ''' </summary>
    Private Shared Sub AbrirConexionConsultaLarga(cnx As Conexion)
        If cnx Is Nothing Then Throw New ArgumentNullException(NameOf(cnx))

        If Not cnx.IsOpen() Then
            cnx.AbrirConexion(True)
        End If

        cnx.SuspenderAutoCierreConexion()
    End Sub

    ''' <summary>
    ''' Nothing is ignored, so this can run in cleanup even when opening failed. Auto-close is
    ''' resumed before closing, which is the reverse of the opening order.
    ''' </summary>
    Private Shared Sub CerrarConexionConsultaLarga(cnx As Conexion)
        If cnx Is Nothing Then Return
        cnx.ReanudarAutoCierreConexion()
        cnx.CerrarConexion()
    End Sub

    Private WithEvents btnAuditoriaBdVsFichero As Button
    Private WithEvents btnResolverConflictosTemporales As Button
    Private WithEvents btnCompaneroConflictos As Button
    Private WithEvents btnReejecutarInsertMaestros As Button
    Private WithEvents btnFase1Excel As Button
    Private WithEvents cboTipoFicheroImportacion As ComboBox
    Private WithEvents cboFicheroImportacionSesion As ComboBox
    Private WithEvents btnSeleccionarFicheroImportacion As Button
    Private WithEvents btnAbrirCarpetaSqlControlIds As Button
    Private WithEvents btnVerConciliacionControlIds As Button
    Private WithEvents btnSeleccionarFicheroRefCliente As Button
    Private WithEvents btnClienteBaseline As Button
    Private WithEvents btnClienteAplicarRechazadas As Button
    Private WithEvents btnClienteCompararEnvio As Button
    Private WithEvents btnClienteGenerarProduccionFecha As Button
    Private WithEvents btnClienteGenerarReenvioHomologadas As Button
    Private WithEvents btnClienteNoHomologadas As Button
    Private WithEvents btnClienteColadasVigencia As Button
    Private WithEvents btnClienteChecklistSemaforo As Button
    Private WithEvents btnClienteEstadoColaSubida As Button
    Private WithEvents chkProduccionAtrasada As CheckBox
    Private WithEvents chkIncluirSinWdump As CheckBox

    ''' <summary>
    ''' Returns True only while the user has not closed the form, it is neither disposed nor
    ''' disposing, and it has a window handle. Code that finishes later checks this before touching
    ''' controls.
    ''' </summary>
    Private Function UiImportacionActiva() As Boolean
        Return Not _uiCerrada AndAlso Not Me.IsDisposed AndAlso Not Me.Disposing AndAlso Me.IsHandleCreated
    End Function

    Private Function ResolverOwnerSeguroParaDialogo() As IWin32Window
        If UiImportacionActiva() Then Return Me
        Return Nothing
    End Function

    ''' <summary>
    ''' A Nothing form returns Cancel without showing anything. When this form can no longer act as
    ''' owner, the dialog is shown without one.
    ''' </summary>
    Private Function MostrarDialogoModalSeguro(frm As Form) As DialogResult
        If frm Is Nothing Then Return DialogResult.Cancel
        Dim owner = ResolverOwnerSeguroParaDialogo()
        If owner Is Nothing Then Return frm.ShowDialog()
        Return frm.ShowDialog(owner)
    End Function

    ''' <summary>
    ''' Does nothing once the UI is gone. Clearing _fase1EnEjecucion also stops FormClosing from
    ''' asking for confirmation.
    ''' </summary>
    Private Sub RestaurarUiTrasFase1()
        If Not UiImportacionActiva() Then Return
        Me.Cursor = Cursors.Default
        btnFase1Cargar.Enabled = True
        If btnFase1Excel IsNot Nothing Then btnFase1Excel.Enabled = True
        _fase1EnEjecucion = False
        pnlProgresoFase1.Visible = False
        progressFilas.Value = 0
        lblProgresoFilas.Text = ""
        AjustarAlturaPanelAcciones()
    End Sub

    Private Sub LorneRel_ResumenImportacionForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only closes started by the user ask for confirmation. Closes from code or from Windows
        ' shutdown skip the question.
        If _fase1EnEjecucion AndAlso e.CloseReason = CloseReason.UserClosing Then
            Dim ans = MessageBox.Show(Me,
                "Hay una importación en curso en segundo plano." & Environment.NewLine &
                "Si cierra ahora, al terminar no se abrirá el preflight ni se actualizará la pantalla." & Environment.NewLine &
                Environment.NewLine &
                "¿Cerrar de todos modos?",
                "LorneRel — importación en curso",
                MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)
            If ans <> DialogResult.Yes Then
                ' Cancelling leaves _uiCerrada False, so the UI stays active.
                e.Cancel = True
                Return
            End If
        End If
        ' From here on UiImportacionActiva returns False.
        _uiCerrada = True
    End Sub

    ''' <summary>
    ''' A hidden, topmost 1x1 form placed off-screen serves as the default owner, so the message box
    ''' comes up in front of other windows.
    ''' </summary>
    Private Function MostrarMensajePrimerPlano(mensaje As String,
                                               titulo As String,
                                               Optional botones As MessageBoxButtons = MessageBoxButtons.OK,
                                               Optional icono As MessageBoxIcon = MessageBoxIcon.Information,
                                               Optional owner As IWin32Window = Nothing) As DialogResult
        Try
            Using frm As New Windows.Forms.Form()
                frm.ShowInTaskbar = False
                frm.StartPosition = FormStartPosition.Manual
                frm.Size = New Size(1, 1)
                frm.Location = New Point(-32000, -32000)
                frm.TopMost = True
                frm.Show()
                frm.BringToFront()
                ' An explicit owner takes precedence over the helper form. A Nothing text becomes
                ' "" and a Nothing title becomes "Aviso".
                Return MessageBox.Show(If(owner, frm), If(mensaje, ""), If(titulo, "Aviso"), botones, icono)
            End Using
        Catch
            ' If the helper form cannot be created or shown, an unowned message box is used
            ' instead.
            Return MessageBox.Show(If(mensaje, ""), If(titulo, "Aviso"), botones, icono)
        End Try
    End Function

    ''' <summary>
    ''' Fields are set before InitializeComponent, so any handler raised during control setup sees
    ''' initialized state.
    ''' </summary>
    Public Sub New(resumen As LorneRelResumenImportacion)
        _revisionPreDmlCompletada = False
        _logFase2 = New List(Of String)()
        _syncOperacionesDbImportadorUi = New Object()
        _operacionDbImportadorEnCurso = False
        _sincronizandoSelectorFicheroImportacion = False
        _fase1EnEjecucion = False
        _uiCerrada = False
        _ultimaEtapaProgresoLog = ""
        _ultimoIdEnvioLoteSpool = 0L
        InitializeComponent()
        _imp = Nothing
        ' _res is not Nothing when the constructor ends.
        _res = If(resumen, New LorneRelResumenImportacion())
        _planes = Nothing
    End Sub
End Class
