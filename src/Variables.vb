''' <summary>Rutas de trabajo comunes de la aplicación.</summary>
Public Module Variables
    ''' <summary>Carpeta base de trabajo local (la misma que usan las salidas de importación cliente).</summary>
    Public rutaTrabajoBase As String = "C:\Solvirel_dodom"
End Module
