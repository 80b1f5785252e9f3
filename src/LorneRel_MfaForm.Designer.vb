Option Strict On
Option Explicit On

Partial Class LorneRel_MfaForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly _lblNumero As Label
    Private ReadOnly _lblMensaje As Label
    Private ReadOnly _lblCuenta As Label
    Private ReadOnly _btnTraer As Button
End Class
