''' <summary>
''' Shows an always-on-top progress window with a message label above a progress bar, both placed in
''' a one-column table panel that fills the form. The bar starts as an indeterminate marquee, and
''' the first SetProgreso call turns it into a 0–100 determinate bar that no shown code turns back.
''' SetMensaje and SetProgreso each change a control and then process pending window messages, so
''' the change repaints while the caller keeps working on the UI thread.
''' </summary>
Public Class FrmProgress

    Private WithEvents pb As ProgressBar
    Private lblMensaje As Label
    Private tlp As TableLayoutPanel

    Public Sub New(Optional mensaje As String = "Procesando, por favor espere...")
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.CenterParent
        ' Without a control box the user cannot close the window, so the caller must close it.
        ControlBox = False
        TopMost = True
        ShowInTaskbar = False
        Size = New Size(350, 100)
        Text = "Procesando..."
        BackColor = Color.WhiteSmoke

        lblMensaje = New Label() With {
            .AutoSize = False,
            .Dock = DockStyle.Top,
            .Height = 30,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 10, FontStyle.Regular),
            .Text = mensaje
        }

        pb = New ProgressBar() With {
            .Dock = DockStyle.Bottom,
            .Height = 25,
            .Style = ProgressBarStyle.Marquee,
            .MarqueeAnimationSpeed = 30
        }
        ' Crear el panel que contendrá ambos controles
        tlp = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Location = New Point(1, 1),
            .Name = "tlp_progressbar",
            .ColumnCount = 1,
            .RowCount = 2,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink
        }
        tlp.Controls.Add(lblMensaje, 0, 0)
        tlp.Controls.Add(pb, 0, 0)

        Controls.Add(tlp)
    End Sub

    Public Sub SetMensaje(texto As String)
        lblMensaje.Text = texto
        Application.DoEvents()
    End Sub

    Public Sub SetProgreso(valor As Integer)

        If pb.Style <> ProgressBarStyle.Continuous Then
            pb.Style = ProgressBarStyle.Continuous
            pb.Minimum = 0
            pb.Maximum = 100
        End If


        ' Clamping avoids the ArgumentOutOfRangeException an out-of-range Value throws; for
        ' example, 150 shows as 100 and -5 as 0.
        If valor < pb.Minimum Then valor = pb.Minimum
        If valor > pb.Maximum Then valor = pb.Maximum

        pb.Value = valor
        Application.DoEvents()
    End Sub

    Private Sub FrmProgress_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ProgressBar1 = New ProgressBar()
        ProgressBar1.Style = ProgressBarStyle.Marquee
        ProgressBar1.MarqueeAnimationSpeed = 100
    End Sub
End Class
