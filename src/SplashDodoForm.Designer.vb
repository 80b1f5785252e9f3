Partial Public NotInheritable Class SplashDodoForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly _tmr As New Timer()
    Private ReadOnly _picDodo As New PictureBox()
    Private ReadOnly _picLogo As New PictureBox()
    Private ReadOnly _lblJalnoVio As New Label()

End Class
