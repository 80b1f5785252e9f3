Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Linq.Expressions
Imports DataGridViewAutoFilter

Partial Public Class Gestion_Circuitos
    Inherits Form

    ' ---- Ayudas (tooltips): una ventanita de hint al pasar sobre un botón o celda

    ' Botones y combos con un alto estándar para que no se aplasten

    ' Campos (controles)

    ' ========================================================================
    ' Paleta de colores por familia
    ' ========================================================================

    Private Shared Function TonoFamilia(familia As String) As Color
        Dim c As Color
        ' The null check turns a null family into an empty key, because Dictionary.TryGetValue
        ' throws on a null key; any family missing from the palette gets SystemColors.Control.
        If ColorFamilia.TryGetValue(If(familia, ""), c) Then Return c
        Return SystemColors.Control
    End Function
    Private Shared Function TonoFamiliaCompleta(familia As String) As Color
        Dim c As Color
        ' Lookup falls back in two steps: the full palette first, then the basic family tone, and
        ' finally SystemColors.Control.
        If ColorFamiliaCompleta.TryGetValue(If(familia, ""), c) Then Return c
        Return TonoFamilia(familia)
    End Function

    ' ========================================================================
    '  Paleta y maquetación de la ficha
    ' ========================================================================


    ''' <summary>
    ''' Each call adds a new set of controls to the three group boxes and repoints the field
    ''' references to the newest ones, so it should run once per form.
    ''' </summary>
    Public Sub ConstruirPestanaCircuito()
        ' Catálogo de etapas de los circuitos
        _etapas = CircuitoFechasCatalogo.Cargar(New Funciones(_asunto, _auth_id, _id_cliente), _asunto)
        _anchoBotonEtapa = AnchoBotonEtapa()

        ' Los tres tercios de la pestaña
        gb_p_hidraulica.Controls.Add(CrearTercioDefinicion())
        gb_fechas.Controls.Add(CrearTercioFechas())
        gb_entrega_cliente.Controls.Add(CrearTercioActividad())
    End Sub

    ' ========================================================================
    '  Tercio 1: definición del circuito
    '  Fila 1: rótulo, caja de edición del alias, boton de guardado y
    '  código oficial. 
    '  Fila 2: presiones y categorías de las líneas 
    '  Fila 3: presión de prueba a aplicar (se guarda en la ficha) 
    '  Fila 4: selectores 
    '  Fila 5: botonera de la ficha
    ' ========================================================================
    Private Shared Function Rejilla(filas As Integer) As TableLayoutPanel
        Dim t As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = filas,
            .Margin = New Padding(0), .Padding = New Padding(2)}
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Return t
    End Function

    ' Rótulo de un campo del tercio
    Private Shared Function Rotulo(texto As String) As Label
        Dim lb As New Label With {.Text = texto, .Dock = DockStyle.Fill, .Margin = New Padding(0),
                                  .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True,
                                  .Font = New Drawing.Font("Tahoma", 7, FontStyle.Italic),
                                  .ForeColor = ColorHint}
        Return lb
    End Function

    ' Valor calculado del tercio (códigos, presiones y categorías)
    Private Shared Function Valor(nombre As String) As Label
        Dim lb As New Label With {.Name = nombre, .Dock = DockStyle.Fill, .Margin = New Padding(0),
                                  .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True,
                                  .Font = New Drawing.Font("Tahoma", 8.25, FontStyle.Bold),
                                  .ForeColor = ColorPieTexto}
        Return lb
    End Function

    ' Boton de la botonera, con su ayuda al pasar por encima
    Private Function Boton(texto As String, ancho As Integer, ayuda As String) As Button
        Dim bt As New Button With {.Text = texto, .Width = ancho, .Height = 23, .Font = New Drawing.Font("Tahoma", 7.5),
                                   .Margin = New Padding(0, 1, 3, 1)}
        ' An empty or Nothing help text leaves the button without a tooltip. This relies on
        ' _ayudaCircuito, a ReadOnly field that can only be assigned during construction.
        If Not String.IsNullOrEmpty(ayuda) Then _ayudaCircuito.SetToolTip(bt, ayuda)
        Return bt
    End Function

    Private Function CrearTercioDefinicion() As Control
        Dim t As TableLayoutPanel = Rejilla(5)
        ' The fixed rows add up to 26 + 40 + 26 + 27 = 119 px, and the selector row gets whatever
        ' height is left. If the group box is shorter than that plus padding, the selector row
        ' shrinks to nothing. Row styles apply by index, so a new row needs its own style, its own
        ' Controls.Add and a higher count in Rejilla.
        t.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))         ' fila 0: alias + codigo oficial
        ' This strip shares the 40 px AltoFilaBotones constant, so changing the constant also
        ' resizes the line pressure and category strip.
        t.RowStyles.Add(New RowStyle(SizeType.Absolute, AltoFilaBotones))         ' fila 1: presiones y categorías
        t.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))         ' fila 2: presión de prueba
        t.RowStyles.Add(New RowStyle(SizeType.Percent, 100))        ' fila 3: rejilla de selectores
        t.RowStyles.Add(New RowStyle(SizeType.Absolute, 27))         ' fila 4: botonera
        t.Controls.Add(CrearFilaAlias(), 0, 0)
        t.Controls.Add(CrearFranjaLineas(), 0, 1)
        t.Controls.Add(CrearFilaPresionPrueba(), 0, 2)
        t.Controls.Add(CrearRejillaSelectores(), 0, 3)
        t.Controls.Add(CrearBotoneraFicha(), 0, 4)
        Return t
    End Function

    ' Fila del alias Solvirel: caja de edición, boton de guardado y el código oficial 
    Private Function CrearFilaAlias() As Control
        Dim t As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .Margin = New Padding(0, 0, 0, 3), .Padding = New Padding(0)}
        ' The fixed columns take 108 + 130 + 60 = 298 px, and the official code gets the rest of
        ' the width.
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 108))  ' rótulo
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))  ' caja de edición del alias
        ' Because the button is docked to fill, its width comes from this 60 px column less its 4
        ' px right margin, which gives 56 px, not from the width passed to Boton.
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 60))   ' boton de guardado
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))  ' código oficial

        ' MaxLength only limits what the user types; text set from code is not cut to 60
        ' characters.
        _tbAlias = New TextBox With {.Name = "tb_alias_circuito", .Dock = DockStyle.Fill, .Margin = New Padding(0, 1, 4, 1), .Font = New Drawing.Font("Tahoma", 8.25), .MaxLength = 60}
        _ayudaCircuito.SetToolTip(_tbAlias, "Nombre Solvirel del circuito. Se guarda en los circuitos marcados y es lo que se ve en listas y rejillas")
        Dim btGuardar As Button = Boton("Guardar", 56, "Guarda el nombre Solvirel en los circuitos marcados")
        btGuardar.Dock = DockStyle.Fill
        btGuardar.Margin = New Padding(0, 1, 4, 1)
        ' A new button is created on every call, so this handler is attached only once per button.
        AddHandler btGuardar.Click, AddressOf GuardarAliasCircuito
        ' The field references are kept so that other code can fill in these values after the
        ' layout is built.
        _lbCodCircuito = Valor("lb_cod_circuito")
        _ayudaCircuito.SetToolTip(_lbCodCircuito, "Codigo oficial: es el que sale hacia cliente, laboratorio y documentos")

        t.Controls.Add(New Label With {.Text = "Nombre Solvirel", .Dock = DockStyle.Fill, .Margin = New Padding(0),
                                       .TextAlign = ContentAlignment.MiddleLeft, .Font = New Drawing.Font("Tahoma", 8.25), .ForeColor = ColorRotulo}, 0, 0)
        t.Controls.Add(_tbAlias, 1, 0)
        t.Controls.Add(btGuardar, 2, 0)
        t.Controls.Add(_lbCodCircuito, 3, 0)
        Return t
    End Function

    ' Franja de presión y categoría de las líneas: ocupan dos filas para cada uno, rótulo arriba y valor debajo. 
    Private Function CrearFranjaLineas() As Control
        Dim t As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2, .Margin = New Padding(0), .Padding = New Padding(0), .BackColor = ColorPieFondo,
            .BorderStyle = BorderStyle.FixedSingle}
        ' The 55/45 split gives the pressure value slightly more width than the category value.
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55))
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45))
        ' The caption row is fixed at 14 px, and the value row below it takes the rest of the 40
        ' px strip.
        t.RowStyles.Add(New RowStyle(SizeType.Absolute, 14))
        t.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        _lbPresionLineas = Valor("lb_pres_circuito")
        _lbCategoriaLineas = Valor("lb_cat_circuito")
        t.Controls.Add(Rotulo("Presion de las lineas"), 0, 0)
        t.Controls.Add(Rotulo("Categoria de las lineas"), 1, 0)
        t.Controls.Add(_lbPresionLineas, 0, 1)
        t.Controls.Add(_lbCategoriaLineas, 1, 1)
        Return t
    End Function

    ' Fila de la presión de prueba: la presión a aplicar en hidráulica, que
    ' se guarda con la ficha
    Private Function CrearFilaPresionPrueba() As Control
        Dim t As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .Margin = New Padding(0, 3, 0, 0), .Padding = New Padding(0)}
        ' This 108 px column matches the caption column of the alias row, so both captions and
        ' both edit boxes line up.
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 108))
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 80))
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim lb As New Label With {.Text = "Presion de prueba", .Dock = DockStyle.Fill, .Margin = New Padding(0),
                                  .TextAlign = ContentAlignment.MiddleLeft, .Font = New Drawing.Font("Tahoma", 8.25), .ForeColor = ColorRotulo}
        ' The box takes the pressure in bar, as the label beside it says; the unit is not part of
        ' the text.
        _tbPresionPrueba = New TextBox With {.Name = "tb_presion_prueba", .Dock = DockStyle.Fill, .Margin = New Padding(0, 1, 4, 1),
                                             .Font = New Drawing.Font("Tahoma", 8.25), .TextAlign = HorizontalAlignment.Right}

        t.Controls.Add(lb, 0, 0)
        t.Controls.Add(_tbPresionPrueba, 1, 0)
        t.Controls.Add(New Label With {.Text = "bar · se guarda con la ficha", .Dock = DockStyle.Fill,
                                       .Margin = New Padding(0), .TextAlign = ContentAlignment.MiddleLeft,
                                       .Font = New Drawing.Font("Tahoma", 7, FontStyle.Italic), .ForeColor = ColorHint}, 2, 0)
        Return t
    End Function
End Class
