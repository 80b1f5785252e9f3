''' <summary>
''' Manejadores del editor de uniones: material, altura del selector y tipo de pieza de cada
''' extremo, reordenado de la cadena y cambio de pestaña del editor de la unión.
''' </summary>
Partial Public Class PorcentajeEnd_ConfigUniones
    Inherits Form

    Private Sub OnCambiarMaterial1(sender As Object, e As EventArgs)
        AlElegirMaterialExtremo(1)
    End Sub

    Private Sub OnCambiarMaterial2(sender As Object, e As EventArgs)
        AlElegirMaterialExtremo(2)
    End Sub

    Private Sub AlturaSelector1(sender As Object, e As EventArgs)
        AjustarFilaMaterial(1)
    End Sub

    Private Sub AlturaSelector2(sender As Object, e As EventArgs)
        AjustarFilaMaterial(2)
    End Sub

    Private Sub OnCambiarElemento1(sender As Object, e As EventArgs)
        AlCambiarTipoExtremo(1)
    End Sub

    Private Sub OnCambiarElemento2(sender As Object, e As EventArgs)
        AlCambiarTipoExtremo(2)
    End Sub

    ''' <summary>Intercambia la unión seleccionada con la anterior de su cadena.</summary>
    Private Sub SubirOrdenSeleccion()
        MoverOrden(-1)
    End Sub

    ''' <summary>Intercambia la unión seleccionada con la siguiente de su cadena.</summary>
    Private Sub BajarOrdenSeleccion()
        MoverOrden(1)
    End Sub

    ''' <summary>Carga la pestaña del editor de la unión que se acaba de activar (una vez por unión).</summary>
    Private Sub AlCambiarTabEditor()
        CargarTabUnionActiva()
    End Sub

End Class
