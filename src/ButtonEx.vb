''' <summary>
''' Button subclass carrying one extra integer property for callers.
''' </summary>
Public Class ButtonEx
    Inherits Button

    Property Visual_circuito As Integer
End Class
