Partial Friend NotInheritable Class LorneRelDlgSobrescritura
    Inherits Form

    Private ReadOnly _txtMotivo As TextBox
    Private ReadOnly _btnAceptar As Button

End Class
