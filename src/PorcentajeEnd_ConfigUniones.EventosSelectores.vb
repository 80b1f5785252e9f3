''' <summary>
''' Manejadores del editor de uniones: material, altura del selector y tipo de pieza de cada
''' extremo, reordenado de la cadena y cambio de pestaña del editor P3.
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

    ''' <summary>Carga la pestaña P3 que se acaba de activar (una vez por unión).</summary>
    Private Sub AlCambiarTabEditorP3()
        CargarTabP3Activa()
    End Sub

End Class
