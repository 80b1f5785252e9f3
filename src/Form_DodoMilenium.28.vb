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

    Partial Friend NotInheritable Class eh
        ''' <summary>Estado compartido de la vista previa de la consulta 2 (producción total).</summary>
        Friend Class eg
            ''' <summary>Resultado mostrado (periodo o proyecto completo).</summary>
            Public crd As DataTable
            ''' <summary>Filas visibles tras los filtros de cabecera.</summary>
            Public cre As DataTable
            Public crf As Funciones
            ''' <summary>True si lo mostrado es un periodo de día o semana.</summary>
            Public crg As Boolean
            ''' <summary>Resultado sin filtro de fechas (caché del "Reset proyecto").</summary>
            Public crh As DataTable
            Public cri As Form_DodoMilenium
        End Class
    End Class

    Partial Friend NotInheritable Class eo
        ''' <summary>Estado compartido de la vista previa de la consulta 8 (resumen por área).</summary>
        Friend Class ep
            Public cvu As ResumenProyectoConsultas.FiltrosMandoConsulta8
            ''' <summary>Detalle filtrado.</summary>
            Public cvv As DataTable
            ''' <summary>Detalle completo.</summary>
            Public cvw As DataTable
            Public cvx As ResumenProyectoConsultas.ZonasPulgadasAsunto
            ''' <summary>Resumen por área sin filtrar.</summary>
            Public cvy As DataTable
            ''' <summary>Resumen por área filtrado mostrado.</summary>
            Public cvz As DataTable
            ''' <summary>Descripción de los filtros aplicados.</summary>
            Public cwa As String
        End Class
    End Class

End Class
