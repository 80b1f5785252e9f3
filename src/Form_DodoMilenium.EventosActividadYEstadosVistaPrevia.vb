Partial Public Class Form_DodoMilenium
    Inherits Form

    ''' <summary>
    ''' Formulario de acceso (Panel_Inicio) que abrió esta sesión; su etiqueta lbldodo guarda el
    ''' id del empleado autenticado, que el mando usa como usuario ejecutor.
    ''' </summary>
    Friend FormLogin_Alterno As Panel_Inicio

    Private Sub OnVistaTareasCambiada(sender As Object, e As EventArgs)
        RecargarTareasMiActividad()
    End Sub

    Private Sub OnConcluidasTareasCambiado(sender As Object, e As EventArgs)
        RecargarTareasMiActividad()
    End Sub

    Private Sub OnDiaActividadCambiado(sender As Object, e As EventArgs)
        RecargarActividadPersonal()
    End Sub

    Partial Friend NotInheritable Class VistaPreviaConsulta2
        ''' <summary>Estado compartido de la vista previa de la consulta 2 (producción total).</summary>
        Friend Class EstadoVistaPreviaConsulta2
            ''' <summary>Resultado mostrado (periodo o proyecto completo).</summary>
            Public resultado As DataTable
            ''' <summary>Filas visibles tras los filtros de cabecera.</summary>
            Public filtradas As DataTable
            Public fn As Funciones
            ''' <summary>True si lo mostrado es un periodo de día o semana.</summary>
            Public esPeriodoDiaOSemana As Boolean
            ''' <summary>Resultado sin filtro de fechas (caché del "Reset proyecto").</summary>
            Public proyectoCompleto As DataTable
            Public formulario As Form_DodoMilenium
        End Class
    End Class

    Partial Friend NotInheritable Class VistaPreviaConsulta8
        ''' <summary>Estado compartido de la vista previa de la consulta 8 (resumen por área).</summary>
        Friend Class EstadoVistaPreviaConsulta8
            Public filtros As ResumenProyectoConsultas.FiltrosMandoConsulta8
            ''' <summary>Detalle filtrado.</summary>
            Public detalleFiltrado As DataTable
            ''' <summary>Detalle completo.</summary>
            Public detalleCompleto As DataTable
            Public zonas As ResumenProyectoConsultas.ZonasPulgadasAsunto
            ''' <summary>Resumen por área sin filtrar.</summary>
            Public resumenArea As DataTable
            ''' <summary>Resumen por área filtrado mostrado.</summary>
            Public resumenAreaFiltrado As DataTable
            ''' <summary>Descripción de los filtros aplicados.</summary>
            Public descripcionFiltros As String
        End Class
    End Class

End Class
