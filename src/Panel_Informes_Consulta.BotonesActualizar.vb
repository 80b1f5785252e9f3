Partial Public Class Panel_Informes_Consulta

    ''' <summary>"Actualizar": aplica los filtros sobre la caché en memoria.</summary>
    Private Async Sub BtActualizar_Click(sender As Object, e As EventArgs)
        Await RefrescarAsync()
    End Sub

    ''' <summary>"Recargar": descarta la caché y vuelve a consultar el servidor.</summary>
    Private Async Sub BtRecargar_Click(sender As Object, e As EventArgs)
        InvalidarCacheBacklog()
        Await RefrescarAsync(True)
    End Sub

End Class
