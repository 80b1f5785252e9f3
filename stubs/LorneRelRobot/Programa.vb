' LorneRelRobot (sustituto). NO es el robot real: el LorneRelRobot.exe de verdad (.NET 8 + Chromium
' Playwright) entra en el portal web LorneRel del cliente con MFA en el móvil y sube la cola AUTORIZADO.
' Ese portal no se puede tener aquí, así que este programa de consola solo hace lo que JalnoVio lee de
' vuelta: toma los argumentos de LorneRel_RobotLauncher, lee la cola en la BD del entorno
' (LORNEREL_DB_PORT), comprueba las credenciales del usuario, escribe estado\ultimo_arranque.json y
' estado\mfa.json, deja en cada fila tomada el resultado «portal no accesible» y sale con los códigos
' que entiende el lanzador: 0 lote tratado, 1 NDE100, 4 cola/BD, 6 sin AUTORIZADOS, 7 sin credenciales.

''' <summary>Argumentos que pasa LorneRel_RobotLauncher.ConstruirStartInfo.</summary>
Friend NotInheritable Class OpcionesRobot
    Public Property MaxItems As Integer
    Public Property AutoAuthYSubir As Boolean
    Public Property Sobrescribir As Boolean
    Public Property IdAsunto As Integer
    Public Property CicloUsuario As Integer
    Public Property Visible As Boolean
    Public Property SoloNde100 As Boolean
    Public Property ForzarNde100 As Boolean
    ''' <summary>"" (cola de subida de informes), "weld" o "union".</summary>
    Public Property Canal As String = ""
    Public ReadOnly Property Ignorados As New List(Of String)

    Public Shared Function Leer(args As String()) As OpcionesRobot
        Dim o As New OpcionesRobot()
        Dim i As Integer = 0
        While i < args.Length
            Dim a As String = args(i).Trim()
            Select Case a.ToLowerInvariant()
                Case "--max" : o.MaxItems = Entero(args, i)
                Case "--asunto" : o.IdAsunto = Entero(args, i)
                Case "--ciclo-usuario" : o.CicloUsuario = Entero(args, i)
                Case "--canal"
                    If i + 1 < args.Length Then i += 1 : o.Canal = args(i).Trim().ToLowerInvariant()
                Case "--auto-auth-y-subir" : o.AutoAuthYSubir = True
                Case "--sobrescribir" : o.Sobrescribir = True
                Case "--visible" : o.Visible = True
                Case "--solo-nde100" : o.SoloNde100 = True
                Case "--forzar-nde100" : o.ForzarNde100 = True
                Case Else : o.Ignorados.Add(a)
            End Select
            i += 1
        End While
        If Environment.GetEnvironmentVariable("LORNEREL_UI_VISIBLE") = "1" Then o.Visible = True
        Return o
    End Function

    ''' <summary>Lee el número que sigue a la opción y avanza el índice; 0 si falta o no es número.</summary>
    Private Shared Function Entero(args As String(), ByRef i As Integer) As Integer
        Dim n As Integer
        If i + 1 < args.Length AndAlso Integer.TryParse(args(i + 1), NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then
            i += 1
            Return n
        End If
        Return 0
    End Function

    Public Function Texto() As String
        Dim partes As New List(Of String)
        If SoloNde100 Then partes.Add("--solo-nde100" & If(ForzarNde100, " --forzar-nde100", ""))
        If Canal <> "" Then partes.Add("--canal " & Canal)
        If MaxItems > 0 Then partes.Add("--max " & MaxItems.ToString(CultureInfo.InvariantCulture))
        If AutoAuthYSubir Then partes.Add("--auto-auth-y-subir")
        If Sobrescribir Then partes.Add("--sobrescribir")
        If IdAsunto > 0 Then partes.Add("--asunto " & IdAsunto.ToString(CultureInfo.InvariantCulture))
        If CicloUsuario > 0 Then partes.Add("--ciclo-usuario " & CicloUsuario.ToString(CultureInfo.InvariantCulture))
        If Visible Then partes.Add("--visible")
        Return String.Join(" ", partes)
    End Function
End Class

Friend Module Programa

    Private Const SalidaOk As Integer = 0
    Private Const SalidaNde100 As Integer = 1
    Private Const SalidaCola As Integer = 4
    Private Const SalidaSinAutorizados As Integer = 6
    Private Const SalidaSinCredenciales As Integer = 7

    Private Const TextoPortal As String = "el portal LorneRel no es accesible desde el robot sustituto (stubs/LorneRelRobot)"

    Function Main(args As String()) As Integer
        Dim opc = OpcionesRobot.Leer(args)
        Dim est As New EstadoRobot()
        Dim bd As New ColaRobot()
        est.Log("LorneRelRobot sustituto · argumentos: " & opc.Texto() & " · BD " & bd.EntornoBd)
        For Each a In opc.Ignorados
            est.Log("Argumento no reconocido (se ignora): " & a)
        Next
        If opc.Visible Then est.Log("Modo visible pedido: este sustituto no abre navegador.")
        est.EscribirArranque("running", -1, "Robot sustituto en marcha.", bd.EntornoBd)
        est.EscribirMfaSinLogin(opc.CicloUsuario, "Robot sustituto: sin login ni MFA, " & TextoPortal & ".")

        Dim resultado As String = "", mensaje As String = "", codigo As Integer
        Try
            If opc.SoloNde100 Then
                codigo = RutinaNde100(opc, bd, resultado, mensaje)
            Else
                codigo = TratarCola(opc, bd, est, resultado, mensaje)
            End If
        Catch ex As Exception
            est.Log("Error: " & ex.ToString())
            If opc.SoloNde100 Then
                codigo = SalidaNde100 : resultado = "error_nde100"
                mensaje = "Rutina END100 / NDE100 no completada: " & ex.Message
            Else
                codigo = SalidaCola : resultado = "error_cola"
                mensaje = "Error al leer o actualizar la cola (BD " & bd.EntornoBd & "): " & ex.Message
            End If
        End Try

        est.Log("Resultado " & resultado & " (exit " & codigo.ToString(CultureInfo.InvariantCulture) & "): " & mensaje)
        est.EscribirArranque(resultado, codigo, mensaje, bd.EntornoBd)
        Return codigo
    End Function

    ''' <summary>
    ''' El robot real entra en el portal y activa en Preparation → NDE100 los welds elegibles; no toca la cola.
    ''' Aquí solo se comprueban las credenciales y se informa de que la rutina no se pudo hacer.
    ''' </summary>
    Private Function RutinaNde100(opc As OpcionesRobot, bd As ColaRobot, ByRef resultado As String, ByRef mensaje As String) As Integer
        Dim faltan As String = bd.ComprobarCredenciales(opc.CicloUsuario)
        If faltan IsNot Nothing Then
            resultado = "sin_credenciales" : mensaje = faltan
            Return SalidaSinCredenciales
        End If
        resultado = "error_nde100"
        mensaje = "Rutina END100 / NDE100 no ejecutada: " & TextoPortal & ". No se activó ningún weld."
        Return SalidaNde100
    End Function

    Private Function TratarCola(opc As OpcionesRobot, bd As ColaRobot, est As EstadoRobot,
                                ByRef resultado As String, ByRef mensaje As String) As Integer
        Dim cola As ColaRobot.DefinicionCola
        Select Case opc.Canal
            Case "" : cola = ColaRobot.ColaSubida
            Case "weld" : cola = ColaRobot.ColaWeld
            Case "union" : cola = ColaRobot.ColaUnion
            Case Else
                resultado = "error_cola" : mensaje = "Canal no reconocido: " & opc.Canal & " (weld | union)."
                Return SalidaCola
        End Select

        ' Con --sobrescribir también entran las filas que el operador pasó a SOBRESCRIBIR.
        Dim estados As New List(Of String) From {"AUTORIZADO"}
        If opc.Sobrescribir AndAlso cola Is ColaRobot.ColaSubida Then estados.Add("SOBRESCRIBIR")

        Dim filas As List(Of ColaRobot.FilaCola)
        Try
            filas = bd.LeerCola(cola, estados, opc.IdAsunto, opc.CicloUsuario, opc.MaxItems)
        Catch ex As Exception
            est.Log("Error al leer la cola: " & ex.ToString())
            resultado = "error_cola"
            mensaje = "Error al leer la cola " & cola.Tabla & " (BD " & bd.EntornoBd & "): " & ex.Message
            Return SalidaCola
        End Try
        est.Log(filas.Count.ToString(CultureInfo.InvariantCulture) & " fila(s) " & String.Join("/", estados) & " en " & cola.Tabla)

        If filas.Count = 0 Then
            resultado = "sin_autorizados"
            mensaje = "0 filas " & String.Join("/", estados) & " en " & cola.Tabla &
                If(opc.IdAsunto > 0, " para el asunto " & opc.IdAsunto.ToString(CultureInfo.InvariantCulture), "") &
                If(opc.CicloUsuario > 0, " autorizadas por " & opc.CicloUsuario.ToString(CultureInfo.InvariantCulture), "") &
                " (BD " & bd.EntornoBd & "). Robot sustituto: no se abre navegador ni MFA."
            Return SalidaSinAutorizados
        End If

        ' Sin --ciclo-usuario, las credenciales son las de quien autorizó la primera fila.
        Dim usuario As Integer = opc.CicloUsuario
        If usuario <= 0 Then usuario = filas(0).EAutorizar
        Dim faltan As String = bd.ComprobarCredenciales(usuario)
        If faltan IsNot Nothing Then
            resultado = "sin_credenciales" : mensaje = faltan
            Return SalidaSinCredenciales
        End If

        ' Aquí el robot real abriría Chromium, entraría al portal y subiría cada fila.
        Dim texto As String = "ERROR robot sustituto " & DateTime.Now.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture) &
            ": " & TextoPortal & "; no se subió nada a LorneRel. Reautorice la fila cuando esté el robot real."
        Dim n As Integer = 0
        For Each f In filas
            n += bd.MarcarError(cola, f, texto)
        Next
        resultado = "portal_no_accesible"
        mensaje = "Robot sustituto: " & n.ToString(CultureInfo.InvariantCulture) & " de " & filas.Count.ToString(CultureInfo.InvariantCulture) &
            " fila(s) " & String.Join("/", estados) & " de " & cola.Tabla & " pasadas a ERROR: " & TextoPortal & "; no se subió nada."
        Return SalidaOk
    End Function

End Module
