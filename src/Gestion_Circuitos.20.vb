Partial Public Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

    Partial Friend NotInheritable Class ahc
        Public jsz As Integer
        Public jta As String
        Public jtb As String
        Public jte As String

        Friend Function jth() As DataTable
            Dim funcionesConsulta As New Funciones(jsz, jta, jtb)
            Return funcionesConsulta.Consulta_datatable_sin_aviso(jte, 60)
        End Function

    End Class

    Friend NotInheritable Class ahd
        Public jti As Integer
        Public jtj As String
        Public jtk As DataTable
        Public jtl As DataTable
        Public jtm As Gestion_Circuitos

        Public Sub New()
        End Sub

        Friend Sub jtn()
            Dim referencia = jtm.LeerReferenciaFichaAlcance(jti)
            jtj = referencia.Item1
            jtk = referencia.Item2
            jtl = referencia.Item3
            ' An empty or whitespace-only reference shows the placeholder text instead of
            ' "Circuito " with nothing after it.
            If String.IsNullOrWhiteSpace(jtj) Then
                jtm.lb_circuito.Text = "Sin circuito seleccionado"
            Else
                jtm.lb_circuito.Text = "Circuito " & jtj
            End If
            ' The cache is written before the summary load, which receives the same jtk table.
            jtm.GuardarCacheFichaUnificada(jti, jtk)
            jtm.CargarResumenCircuito(jti, jtj, jtk, jtl, True, 250)
        End Sub
    End Class

    Friend NotInheritable Class ahe
        Public jto As Integer
        Public jtp As Gestion_Circuitos

        Public Sub New()
        End Sub

        Friend Sub jtq()
            jtp.datos_circuitos_individuales_alias(jto)
        End Sub
        Friend Sub jtr()
            jtp.datos_circuitos_individuales_fechas(jto)
        End Sub
        Friend Sub jts()
            jtp.datos_circuitos_individuales_pruebas(jto)
        End Sub
        Friend Sub jtt()
            jtp.datos_circuitos_individuales_documentos(jto)
        End Sub
        Friend Sub jtu()
            jtp.RefrescarIsometricosDelCircuito(jto)
        End Sub
        Friend Sub jtv()
            jtp.datos_circuitos_individuales_faltas(jto)
        End Sub
        Friend Sub jtw()
            jtp.RefrescarPestanaDdcc(jto)
        End Sub
        Friend Sub jtx()
            jtp.CargarPanelDosierConfig(jto)
        End Sub
    End Class

    Friend NotInheritable Class ahf
        Public jty As Integer
        Public jtz As Gestion_Circuitos

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Each refresh runs to completion on the calling thread before Task.Yield, so awaiting
        ''' these only lets the caller resume after the tab's data is loaded; the work is not moved
        ''' to another thread.
        ''' </summary>
        Friend Async Function jua() As Task
            jtz.datos_circuitos_individuales_alias(jty)
            Await Task.Yield()
        End Function
        Friend Async Function jub() As Task
            jtz.datos_circuitos_individuales_fechas(jty)
            Await Task.Yield()
        End Function
        Friend Async Function juc() As Task
            jtz.datos_circuitos_individuales_pruebas(jty)
            Await Task.Yield()
        End Function
        Friend Async Function jud() As Task
            jtz.datos_circuitos_individuales_documentos(jty)
            Await Task.Yield()
        End Function
        Friend Async Function jue() As Task
            jtz.RefrescarIsometricosDelCircuito(jty)
            Await Task.Yield()
        End Function
        Friend Async Function juf() As Task
            jtz.datos_circuitos_individuales_faltas(jty)
            Await Task.Yield()
        End Function
        Friend Async Function jug() As Task
            jtz.RefrescarPestanaDdcc(jty)
            Await Task.Yield()
        End Function

        Friend Async Function juh() As Task
            jtz.CargarPanelDosierConfig(jty)
            Await Task.Yield()
        End Function

    End Class

    Friend NotInheritable Class ahg
        Public jui As Boolean
        Public juj As Boolean

        Public Sub New(arg0 As ahg)
            If arg0 IsNot Nothing Then
                jui = arg0.jui
                juj = arg0.juj
            End If
        End Sub

        Friend Function juk(g As String) As String
            ' Example: "C:\p\iso1.dwg" with both flags True gives "iso1.dwg .xlsx .pdf", each
            ' suffix keeping its leading space.
            Return IO.Path.GetFileName(g) & If(jui, " .xlsx", "") & If(juj, " .pdf", "")
        End Function
    End Class

    Friend NotInheritable Class ahh
        Public jul As CircuitoDosierCompuesto
        Public jum As Boolean

        Public Sub New(arg0 As ahh)
            If arg0 IsNot Nothing Then
                jul = arg0.jul
                jum = arg0.jum
            End If
        End Sub
    End Class

    Friend NotInheritable Class ahi
        Public jun As Integer
        Public juo As Gestion_Circuitos.ahh

        ''' <summary>
        ''' Only jun is copied; juo has to be assigned before jup is called.
        ''' </summary>
        Public Sub New(arg0 As ahi)
            If arg0 IsNot Nothing Then
                jun = arg0.jun
            End If
        End Sub

        ''' <summary>
        ''' Needs juo and juo.jul set, or this throws NullReferenceException.
        ''' </summary>
        Friend Function jup() As CircuitoDosierCompuesto.Resultado
            Return juo.jul.Generar(jun, juo.jum)
        End Function
        Friend Function juq(a As String) As String
            ' Example: jun = 12 and a = "sin datos" gives "Circuito 12: sin datos".
            Return "Circuito " & jun & ": " & a
        End Function
    End Class

    Friend NotInheritable Class ahj
        Public jur As Boolean?

        Public Sub New()
        End Sub
    End Class

    Friend NotInheritable Class ahk
        Public jus As RadioButton
        Public jut As Gestion_Circuitos.ahl

        Public Sub New()
        End Sub

        Friend Sub juu(sender As Object, e As EventArgs)
            juv()
        End Sub
        Friend Sub juv()
            ' The choice is stored before Close so it is already set when the caller's ShowDialog
            ' returns.
            jut.jux.jur = jus.Checked
            jut.juw.DialogResult = DialogResult.OK
            jut.juw.Close()
        End Sub

    End Class

    Friend NotInheritable Class ahl
        Public juw As Form
        Public jux As Gestion_Circuitos.ahj

        Public Sub New()
        End Sub

        Friend Sub juy(sender As Object, e As EventArgs)
            juz()
        End Sub
        Friend Sub juz()
            ' Nothing here marks a cancelled dialog, so callers can tell it apart from a False
            ' answer given with OK.
            jux.jur = Nothing
            juw.DialogResult = DialogResult.Cancel
            juw.Close()
        End Sub

    End Class

    Friend NotInheritable Class ahm
        Public jva As String

        Public Sub New(arg0 As ahm)
            If arg0 IsNot Nothing Then
                jva = arg0.jva
            End If
        End Sub
    End Class

    Friend NotInheritable Class ahn
        Public jvb As System.Windows.Forms.Form
        Public jvc As Gestion_Circuitos.ahm
        Public jvd As EventHandler

        ''' <summary>
        ''' Only jvb is copied; jvc and jvd stay unset until assigned.
        ''' </summary>
        Public Sub New(arg0 As ahn)
            If arg0 IsNot Nothing Then
                jvb = arg0.jvb
            End If
        End Sub

        Friend Sub jve(s As Object, ev As EventArgs)
            ' The sender must be a Button with a non-null Tag; otherwise the cast or ToString
            ' throws before the dialog result is set.
            jvc.jva = DirectCast(s, Button).Tag.ToString()
            jvb.DialogResult = DialogResult.OK
            jvb.Close()
        End Sub
    End Class

    Partial Friend NotInheritable Class aho
        Public jvf As Funciones
        Public jvg As String
        Public jvh As String
        Public jvi As Gestion_Circuitos

        Public Sub New(arg0 As aho)
            If arg0 IsNot Nothing Then
                jvf = arg0.jvf
                jvg = arg0.jvg
                jvh = arg0.jvh
            End If
        End Sub
    End Class

End Class
