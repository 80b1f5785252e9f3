''' <summary>
''' Tipo de control que crea Funciones.crear_cuadro_herramienta: cada valor es el id que esa
''' función atiende (1 a 11). Configurar_ot lo nombra "cuadros" (alias en su Imports) y usa
''' "Boton" donde TrasmitalLMAT usa "Button"; los dos nombres valen lo mismo.
''' </summary>
Public Enum Controles
    ComboBox = 1
    TextBox = 2
    DateTime = 3
    Label = 4
    Button = 5
    Boton = 5
    CheckBox = 6
    ToolStrip = 7
    NumericUpDown = 8
    Lista = 9
    GroupBox = 10
    RadioButton = 11
End Enum
