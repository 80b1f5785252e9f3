' A borderless, topmost splash window shows the logo, the product title and the dodo image over
' the dark panel color. It closes itself when its timer fires or when the form, the logo or the
' dodo is clicked.
Imports System.Drawing.Drawing2D

Partial Public NotInheritable Class SplashDodoForm

    Private _angulo As Single

    ''' <summary>
    ''' msVisible is the display time in milliseconds; values below 800 are raised to 800 when the
    ''' timer interval is set.
    ''' </summary>
    Public Sub New(Optional ByVal msVisible As Integer = 1800)
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        TopMost = True
        BackColor = AzulOscuroPanel
        Size = New Size(720, 440)
        DoubleBuffered = True

        _picLogo.SizeMode = PictureBoxSizeMode.Zoom
        _picLogo.Image = LogoSolvirel()
        _picLogo.BackColor = Color.Transparent
        _picLogo.Size = New Size(280, 90)
        ' Centering uses the fixed 720 width set above, so the logo sits at x (720 - 280) \ 2 =
        ' 220; changing Size means revisiting these positions.
        _picLogo.Location = New Point((Width - _picLogo.Width) \ 2, 36)
        Controls.Add(_picLogo)

        _lblJalnoVio.Text = "JalnoVio"
        _lblJalnoVio.ForeColor = TextoClaro
        _lblJalnoVio.Font = FuenteTitulo(22)
        _lblJalnoVio.AutoSize = True
        ' Centering assumes the auto-sized title is about 140 pixels wide.
        _lblJalnoVio.Location = New Point((Width - 140) \ 2, 130)
        Controls.Add(_lblJalnoVio)

        _picDodo.SizeMode = PictureBoxSizeMode.Zoom
        _picDodo.Image = DodoProgressImage()
        _picDodo.BackColor = Color.Transparent
        _picDodo.Size = New Size(320, 220)
        _picDodo.Location = New Point((Width - _picDodo.Width) \ 2, 170)
        Controls.Add(_picDodo)

        _tmr.Interval = Math.Max(800, msVisible)
        ' Every close path stops the timer first, so no Tick can arrive after a click has closed
        ' the form.
        AddHandler _tmr.Tick, Sub()
                                  _tmr.Stop()
                                  Close()
                              End Sub
        AddHandler Click, Sub()
                              _tmr.Stop()
                              Close()
                          End Sub
        AddHandler _picDodo.Click, Sub()
                                       _tmr.Stop()
                                       Close()
                                   End Sub
        AddHandler _picLogo.Click, Sub()
                                       _tmr.Stop()
                                       Close()
                                   End Sub

    End Sub

    ''' <summary>
    ''' Starting the timer on Shown rather than in the constructor counts the display time from when
    ''' the window appears.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        _tmr.Start()
    End Sub

    ''' <summary>
    ''' Blocks until the splash closes, modal to owner when one is given; Using disposes the form
    ''' afterwards.
    ''' </summary>
    Public Shared Sub MostrarAlArranque(Optional ByVal owner As IWin32Window = Nothing,
                                        Optional ByVal ms As Integer = 1800)
        Using dlg As New SplashDodoForm(ms)
            If owner IsNot Nothing Then
                dlg.ShowDialog(owner)
            Else
                dlg.ShowDialog()
            End If
        End Using
    End Sub

End Class
