''' <summary>
''' A class that declares no members of its own.
''' </summary>
Public Class VistaUnion
End Class
