''' <summary>
''' Manejadores de la cabecera de filtros del alcance (END todas/ninguna, nombre, fecha, welding
''' completo y reparto de altura de la fila de filtros).
''' </summary>
Partial Public Class PorcentajeEnd_Alcance

    Private Sub OnEndsTodas(sender As Object, e As EventArgs)
        MarcarTodosEnds(True)
    End Sub

    Private Sub OnEndsNinguna(sender As Object, e As EventArgs)
        MarcarTodosEnds(False)
    End Sub

    ''' <summary>Una edición del nombre lo marca como manual: ya no se sustituye por la sugerencia.</summary>
    Private Sub OnNombreAlcanceChanged(sender As Object, e As EventArgs)
        _nombreManual = True
    End Sub

    ''' <summary>La fecha (y "desde") solo se editan con el filtro de fecha activo.</summary>
    Private Sub OnFechaFiltroChanged(sender As Object, e As EventArgs)
        Dim activo As Boolean = chkFecha IsNot Nothing AndAlso chkFecha.Checked
        If dtpFecha IsNot Nothing Then dtpFecha.Enabled = activo
        If chkFechaDesde IsNot Nothing Then chkFechaDesde.Enabled = activo
        SolicitarRecalculoFacetas()
    End Sub

    Private Sub OnWeldingCompletoChanged(sender As Object, e As EventArgs)
        ActualizarBotonesAlcanceSegunWeldingCompleto()
        SolicitarRecalculoFacetas()
    End Sub

    ''' <summary>Las cajas marcadas con TagFiltroMitad ocupan la mitad superior de la fila de filtros.</summary>
    Private Sub OnFilaFiltrosSizeChanged(sender As Object, e As EventArgs)
        Dim tlp = TryCast(sender, TableLayoutPanel)
        If tlp Is Nothing Then Return
        Dim mitad As Integer = System.Math.Max(40, tlp.ClientSize.Height \ 2)
        For Each c As Control In tlp.Controls
            If TypeOf c Is GroupBox AndAlso String.Equals(TryCast(c.Tag, String), TagFiltroMitad, StringComparison.Ordinal) Then
                c.Dock = DockStyle.Top
                c.Height = mitad
            End If
        Next
    End Sub

End Class
