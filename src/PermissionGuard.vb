Option Strict On
Option Infer Off

Imports System.Windows.Forms

''' <summary>
''' Punto común para tomar slugs de permiso y propagarlos a tipos compartidos (consultas,
''' utilidades). También contiene los chequeos declarativos a nivel de formulario.
''' </summary>
Public Module PermissionGuard

    ' ============================================================
    '  Resolución de permisos
    '  Devuelve la primera colección no vacía entre el argumento y los
    '  campos del Form_DodoMilenium (si alguna instancia está
    '  abierta y tiene cargados sus propios permisos).
    ' ============================================================

    ''' <summary>Slugs de permisos generales. Si la colección pasada está
    ''' vacía busca los del <c>Form_DodoMilenium</c> abierto. Null-safe.</summary>
    Public Function ResolverPermisos(permisos As ArrayList) As ArrayList
        ' Only a non-empty collection is returned as is. An empty list falls through to the
        ' main window, so passing an empty list never means "no permissions" here.
        If permisos IsNot Nothing AndAlso permisos.Count > 0 Then Return permisos

        ' Fallback al formulario principal: toma la primera instancia con datos.
        For Each frm As Form In Application.OpenForms
            ' Forms are matched by their Name property, not by type. The DirectCast below
            ' relies on that name being used only by Form_DodoMilenium.
            If frm.Name = "Form_DodoMilenium" Then
                Dim dodo As Form_DodoMilenium = DirectCast(frm, Form_DodoMilenium)
                If dodo._permisos IsNot Nothing AndAlso dodo._permisos.Count > 0 Then
                    ' This is the main window's own list, not a copy, so changes made by the
                    ' caller show up in the main window too.
                    Return dodo._permisos
                End If
            End If
        Next
        ' When neither source has entries, the argument comes back unchanged, which may be
        ' Nothing or an empty list.
        Return permisos
    End Function

    ''' <summary>Slugs especializados de gestión usados por
    ''' formularios CPTCN. Mismo fallback que <see cref="ResolverPermisos"/>.</summary>
    Public Function ResolverPermisosCptcn(permisosCptcn As ArrayList) As ArrayList
        ' Resolved separately from ResolverPermisos, so one list can come from the argument
        ' and the other from the main window.
        If permisosCptcn IsNot Nothing AndAlso permisosCptcn.Count > 0 Then Return permisosCptcn

        For Each frm As Form In Application.OpenForms
            If frm.Name = "Form_DodoMilenium" Then
                Dim dodo As Form_DodoMilenium = DirectCast(frm, Form_DodoMilenium)
                If dodo._permisos_cptcn IsNot Nothing AndAlso dodo._permisos_cptcn.Count > 0 Then
                    Return dodo._permisos_cptcn
                End If
            End If
        Next
        Return permisosCptcn
    End Function

    ''' <summary>
    ''' Propaga los slugs cargados en el formulario principal a otro objeto
    ''' (formulario, clase de consultas, utilidad). Usa reflection para no
    ''' obligar a todos los destinos a implementar la misma interfaz.
    ''' Permite inyectar explícitamente una colección propia antes del fallback.
    ''' </summary>
    Public Sub PropagarPermisos(destino As Object,
                                permisos As ArrayList,
                                Optional permisosCptcn As ArrayList = Nothing)
        ' A Nothing target is ignored without error.
        If destino Is Nothing Then Return

        Dim permisosResueltos As ArrayList = ResolverPermisos(permisos)
        Dim permisosCptcnResueltos As ArrayList = ResolverPermisosCptcn(permisosCptcn)

        Dim t As Type = destino.GetType()

        ' Only public instance fields with these exact names are set. Properties or private
        ' fields with the same names are not touched, and a target without such fields is left
        ' as it was.
        Dim camp1 As Reflection.FieldInfo = t.GetField("_permisos", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
        ' A Nothing result keeps the target's current value, while an empty resolved list does
        ' overwrite it.
        If camp1 IsNot Nothing AndAlso permisosResueltos IsNot Nothing Then
            camp1.SetValue(destino, permisosResueltos)
        End If

        Dim camp2 As Reflection.FieldInfo = t.GetField("_permisos_cptcn", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
        If camp2 IsNot Nothing AndAlso permisosCptcnResueltos IsNot Nothing Then
            camp2.SetValue(destino, permisosCptcnResueltos)
        End If
    End Sub

    ' ============================================================
    '  Verificaciones concretas
    ' ============================================================

    ''' <summary>True si la colección contiene el slug pedido. Nunca lanza:
    ''' devuelve False si la colección es Nothing y True si el slug es vacío.</summary>
    Public Function TienePermiso(permisos As ArrayList, slugPermiso As String) As Boolean
        ' An empty or whitespace slug allows access before any collection is checked, even
        ' when permisos is Nothing.
        If String.IsNullOrWhiteSpace(slugPermiso) Then Return True ' slug vacío → sin gate
        Dim coleccion As ArrayList = ResolverPermisos(permisos)
        ' ArrayList.Contains compares with Equals, so the slug must match exactly, including
        ' case.
        Return coleccion IsNot Nothing AndAlso coleccion.Contains(slugPermiso)
    End Function

    ''' <summary>
    ''' Verifica el permiso y, si falta, muestra un mensaje de error y devuelve
    ''' False. Es el helper que suele llamar cada formulario al arrancar
    ''' cuando comprueba un permiso concreto (ej. <c>admin</c>, <c>upload</c>).
    ''' </summary>
    Public Function ValidarPermisoFormulario(permisos As ArrayList,
                                             slugPermiso As String,
                                             owner As IWin32Window) As Boolean
        If String.IsNullOrWhiteSpace(slugPermiso) Then Return True
        If TienePermiso(permisos, slugPermiso) Then Return True

        ' The owner makes the message modal to the calling window. Closing the form after a
        ' False result is left to the caller.
        MessageBox.Show(owner,
                        $"No tiene permiso ""{slugPermiso}"" en este entorno.",
                        "Autenticación",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Exclamation)
        Return False
    End Function

End Module
