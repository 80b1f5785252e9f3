Partial Public Class PorcentajeEnd_Alcance
    Inherits System.Windows.Forms.Form

    Private rbTodo As RadioButton
    Private rbCampo As RadioButton
    Private rbTaller As RadioButton
    Private cboTecnico As ComboBox
    Private chkFecha As CheckBox
    Private chkFechaDesde As CheckBox
    Private dtpFecha As DateTimePicker
    Private chkWeldingCompleto As CheckBox
    Private btConsultar As Button
    Private btPendienteTecnico As Button
    Private btGenerar As Button
    Private btImprimir As Button
    Private txtNombreAlcance As TextBox
    Private clbArea As CheckedListBox

    Private clbCircuito As CheckedListBox
    Private clbIsometrico As CheckedListBox
    Private _filtroCircuito As PorcentajeEndAlcanceFiltroBuscable
    Private _filtroIsometrico As PorcentajeEndAlcanceFiltroBuscable

    Private clbNotas As CheckedListBox
    Private clbMaterial As CheckedListBox
    Private clbDiametro As CheckedListBox
    Private clbSchedule As CheckedListBox
    Private clbEspecificacion As CheckedListBox
    Private clbTipoUnion As CheckedListBox
    Private cboDiametroClase As ComboBox
    Private cboEspecTt As ComboBox
    Private _filaFiltrosMulti As TableLayoutPanel
    Private _catNotas As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)

    Private clbEnds As CheckedListBox
    Private clbEndsColumnas As CheckedListBox
    Private cboCoincidencias As ComboBox
    Private rbTecTodas As RadioButton
    Private rbTecRx As RadioButton
    Private rbTecPaut As RadioButton
    Private rbEndsY As RadioButton
    Private rbEndsO As RadioButton

    Private Function ConstruirPanelFiltros() As Control
        Dim tlp As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0)
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 348))

        Dim tlpIzq As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(0, 0, 6, 0)
        }
        tlpIzq.RowStyles.Add(New RowStyle(SizeType.Percent, 38))
        tlpIzq.RowStyles.Add(New RowStyle(SizeType.Percent, 62))
        tlpIzq.Controls.Add(ConstruirFilaSuperior(), 0, 0)
        tlpIzq.Controls.Add(ConstruirFilaCombos(), 0, 1)

        Dim tlpFiltrosColumnas As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        tlpFiltrosColumnas.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 96))
        tlpFiltrosColumnas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim tlpColTec As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(0),
            .Margin = New Padding(0, 2, 4, 2)
        }
        tlpColTec.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        tlpColTec.RowStyles.Add(New RowStyle(SizeType.Percent, 50))

        Dim gbTec As New GroupBox With {
            .Text = "Técnica",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4, 2, 4, 2),
            .Margin = New Padding(0, 0, 0, 2)
        }
        Dim flpTec As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(0, 0, 0, 0)
        }
        rbTecTodas = New RadioButton With {.Text = "Todas", .Checked = True, .AutoSize = True, .Margin = New Padding(2, 0, 2, 0), .Font = New Font("Tahoma", 7.5F)}
        rbTecRx = New RadioButton With {.Text = "Rx", .AutoSize = True, .Margin = New Padding(2, 0, 2, 0), .Font = New Font("Tahoma", 7.5F)}
        rbTecPaut = New RadioButton With {.Text = "PAUT", .AutoSize = True, .Margin = New Padding(2, 0, 2, 0), .Font = New Font("Tahoma", 7.5F)}
        flpTec.Controls.Add(rbTecTodas)
        flpTec.Controls.Add(rbTecRx)
        flpTec.Controls.Add(rbTecPaut)
        gbTec.Controls.Add(flpTec)

        Dim gbYo As New GroupBox With {
            .Text = "Y / O",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4, 2, 4, 2),
            .Margin = New Padding(0, 2, 0, 0)
        }
        Dim flpYo As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(0, 0, 0, 0)
        }
        rbEndsY = New RadioButton With {.Text = "Y", .AutoSize = True, .Margin = New Padding(2, 0, 2, 0), .Font = New Font("Tahoma", 7.5F)}
        rbEndsO = New RadioButton With {.Text = "O", .Checked = True, .AutoSize = True, .Margin = New Padding(2, 0, 2, 0), .Font = New Font("Tahoma", 7.5F)}
        AddHandler rbEndsY.CheckedChanged, AddressOf OnEndsYoChanged
        AddHandler rbEndsO.CheckedChanged, AddressOf OnEndsYoChanged
        flpYo.Controls.Add(rbEndsY)
        flpYo.Controls.Add(rbEndsO)
        gbYo.Controls.Add(flpYo)

        tlpColTec.Controls.Add(gbTec, 0, 0)
        tlpColTec.Controls.Add(gbYo, 0, 1)

        Dim gbTipoEnd As New GroupBox With {
            .Text = "Tipos END",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4, 2, 4, 4),
            .Margin = New Padding(0, 2, 0, 2)
        }
        Dim tlpEnds As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(0)
        }
        tlpEnds.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        tlpEnds.RowStyles.Add(New RowStyle(SizeType.Absolute, 16))
        tlpEnds.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim tlpEndsSup As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0, 0, 0, 0)
        }
        tlpEndsSup.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tlpEndsSup.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 96))

        Dim flpSel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Padding = New Padding(0)
        }
        Dim btTodas As New Button With {.Text = "Todas", .Width = 50, .Height = 22, .Margin = New Padding(0, 0, 2, 0), .Font = New Font("Tahoma", 7.5F)}
        Dim btNing As New Button With {.Text = "Ning.", .Width = 44, .Height = 22, .Margin = New Padding(0), .Font = New Font("Tahoma", 7.5F)}
        AddHandler btTodas.Click, AddressOf OnEndsTodas
        AddHandler btNing.Click, AddressOf OnEndsNinguna
        flpSel.Controls.Add(btTodas)
        flpSel.Controls.Add(btNing)

        Dim flpCo As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        cboCoincidencias = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 52,
            .Height = 22,
            .Font = New Font("Tahoma", 7.5F),
            .Margin = New Padding(0)
        }
        AddHandler cboCoincidencias.SelectedIndexChanged, AddressOf OnCoincidenciasChanged
        Dim lblCo As New Label With {
            .Text = "Co.",
            .AutoSize = True,
            .Font = New Font("Tahoma", 7.5F),
            .Margin = New Padding(0, 3, 2, 0)
        }
        flpCo.Controls.Add(cboCoincidencias)
        flpCo.Controls.Add(lblCo)

        tlpEndsSup.Controls.Add(flpSel, 0, 0)
        tlpEndsSup.Controls.Add(flpCo, 1, 0)

        Dim tlpCab As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        tlpCab.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        tlpCab.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        Dim lblFiltro As New Label With {
            .Text = "Filtro",
            .Dock = DockStyle.Fill,
            .TextAlign = System.Drawing.ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 7.5F, FontStyle.Bold),
            .Padding = New Padding(0, 0, 2, 0)
        }
        Dim lblCols As New Label With {
            .Text = "Columnas",
            .Dock = DockStyle.Fill,
            .TextAlign = System.Drawing.ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 7.5F, FontStyle.Bold),
            .Padding = New Padding(2, 0, 0, 0)
        }
        tlpCab.Controls.Add(lblFiltro, 0, 0)
        tlpCab.Controls.Add(lblCols, 1, 0)

        Dim tlpListas As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        tlpListas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        tlpListas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))

        Dim clbEndsLocal As New CheckedListBox With {
            .CheckOnClick = True,
            .IntegralHeight = False,
            .Dock = DockStyle.Fill,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Tahoma", 7.5F),
            .Margin = New Padding(0, 0, 2, 0),
            .HorizontalScrollbar = True
        }
        AddHandler clbEndsLocal.ItemCheck, AddressOf OnEndsItemCheck

        Dim clbEndsColLocal As New CheckedListBox With {
            .CheckOnClick = True,
            .IntegralHeight = False,
            .Dock = DockStyle.Fill,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Tahoma", 7.5F),
            .Margin = New Padding(2, 0, 0, 0)
        }
        AddHandler clbEndsColLocal.ItemCheck, AddressOf OnEndsColumnasItemCheck

        tlpListas.Controls.Add(clbEndsLocal, 0, 0)
        tlpListas.Controls.Add(clbEndsColLocal, 1, 0)

        clbEnds = clbEndsLocal
        clbEndsColumnas = clbEndsColLocal

        tlpEnds.Controls.Add(tlpEndsSup, 0, 0)
        tlpEnds.Controls.Add(tlpCab, 0, 1)
        tlpEnds.Controls.Add(tlpListas, 0, 2)
        gbTipoEnd.Controls.Add(tlpEnds)

        tlpFiltrosColumnas.Controls.Add(tlpColTec, 0, 0)
        tlpFiltrosColumnas.Controls.Add(gbTipoEnd, 1, 0)
        tlp.Controls.Add(tlpIzq, 0, 0)
        tlp.Controls.Add(tlpFiltrosColumnas, 1, 0)
        Return tlp
    End Function

    Private Function ConstruirFilaSuperior() As Control
        Dim tlp As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 6,
            .RowCount = 1,
            .Padding = New Padding(0, 2, 0, 0)
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 36))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 175))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 250))

        Dim gbUbic As New GroupBox With {
            .Text = "Ubicación",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(6, 2, 6, 4),
            .Margin = New Padding(0, 0, 4, 0)
        }
        Dim flp As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(0, 2, 0, 0),
            .Margin = New Padding(0)
        }
        rbTodo = New RadioButton With {.Text = "Todos", .Checked = True, .AutoSize = True, .Margin = New Padding(2, 0, 2, 2)}
        rbCampo = New RadioButton With {.Text = "Campo", .AutoSize = True, .Margin = New Padding(2, 0, 2, 2)}
        rbTaller = New RadioButton With {.Text = "Taller", .AutoSize = True, .Margin = New Padding(2, 0, 2, 2)}
        flp.Controls.Add(rbTodo)
        flp.Controls.Add(rbCampo)
        flp.Controls.Add(rbTaller)

        AddHandler rbTodo.CheckedChanged, AddressOf OnFiltroUbicacionChanged
        AddHandler rbCampo.CheckedChanged, AddressOf OnFiltroUbicacionChanged
        AddHandler rbTaller.CheckedChanged, AddressOf OnFiltroUbicacionChanged
        gbUbic.Controls.Add(flp)

        Dim gbTec As New GroupBox With {
            .Text = "Técnico (zona + remesa)",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8, 4, 8, 6),
            .Margin = New Padding(2, 0, 4, 0)
        }
        cboTecnico = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8.5F)
        }
        AddHandler cboTecnico.SelectedIndexChanged, AddressOf OnTecnicoChanged
        gbTec.Controls.Add(cboTecnico)

        Dim gbNombreAlcance As New GroupBox With {
            .Text = "Nombre alcance",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8, 4, 8, 6),
            .Margin = New Padding(2, 0, 4, 0)
        }
        txtNombreAlcance = New TextBox With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8.5F)
        }
        AddHandler txtNombreAlcance.TextChanged, AddressOf OnNombreAlcanceChanged
        gbNombreAlcance.Controls.Add(txtNombreAlcance)

        Dim gbFecha As New GroupBox With {
            .Text = "Fecha soldado",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(6, 2, 6, 4),
            .Margin = New Padding(2, 0, 4, 0)
        }
        Dim tlpFecha As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(0)
        }
        tlpFecha.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        tlpFecha.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim flpFecha As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .WrapContents = False,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        chkFecha = New CheckBox With {
            .Text = "Filtrar",
            .AutoSize = True,
            .Checked = False,
            .Margin = New Padding(2, 2, 6, 0)
        }
        chkFechaDesde = New CheckBox With {
            .Text = "Desde",
            .AutoSize = True,
            .Checked = False,
            .Enabled = False,
            .Margin = New Padding(2, 2, 2, 0)
        }
        flpFecha.Controls.Add(chkFecha)
        flpFecha.Controls.Add(chkFechaDesde)
        dtpFecha = New DateTimePicker With {
            .Format = DateTimePickerFormat.Short,
            .Dock = DockStyle.Top,
            .Width = 110,
            .Enabled = False,
            .Margin = New Padding(2, 0, 2, 0)
        }
        AddHandler chkFecha.CheckedChanged, AddressOf OnFechaFiltroChanged
        tlpFecha.Controls.Add(flpFecha, 0, 0)
        tlpFecha.Controls.Add(dtpFecha, 0, 1)
        gbFecha.Controls.Add(tlpFecha)

        Dim tlpBotones As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(2, 0, 0, 0),
            .Margin = New Padding(0)
        }
        tlpBotones.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        tlpBotones.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        tlpBotones.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        chkWeldingCompleto = New CheckBox With {
            .Text = "Welding completo",
            .AutoSize = True,
            .Checked = False,
            .Dock = DockStyle.Top,
            .Margin = New Padding(2, 2, 2, 2),
            .Font = New Font("Tahoma", 8.0F, FontStyle.Bold)
        }
        _toolTip.SetToolTip(chkWeldingCompleto, "Consulta de uniones soldadas con welding completo. No permite generar ni imprimir alcance.")
        AddHandler chkWeldingCompleto.CheckedChanged, AddressOf OnWeldingCompletoChanged

        Dim flp2 As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        btConsultar = New Button With {.Text = "Consultar", .Width = 80, .Height = 26, .Margin = New Padding(0, 0, 3, 0)}
        btGenerar = New Button With {.Text = "Generar", .Width = 72, .Height = 26, .Margin = New Padding(0, 0, 3, 0)}
        btImprimir = New Button With {.Text = "Imprimir", .Width = 72, .Height = 26, .Margin = New Padding(0)}

        AddHandler btConsultar.Click, AddressOf OnConsultar
        AddHandler btGenerar.Click, AddressOf OnGenerar
        AddHandler btImprimir.Click, AddressOf OnImprimir
        flp2.Controls.Add(btConsultar)
        flp2.Controls.Add(btGenerar)
        flp2.Controls.Add(btImprimir)
        ActualizarBotonesAlcanceSegunWeldingCompleto()

        Dim flpPend As New FlowLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Padding = New Padding(0, 3, 0, 0),
            .Margin = New Padding(0)
        }
        btPendienteTecnico = New Button With {
            .Text = "Pendiente Técnico",
            .Width = 130,
            .Height = 26,
            .Margin = New Padding(0)
        }
        _toolTip.SetToolTip(btPendienteTecnico, "Uniones de los alcances guardados del técnico seleccionado que aún no tienen remesa ni informe." & Chr(13) & Chr(10) & "Muestra todos los END que debería llevar cada unión (✓ hecho / X pendiente), no solo los del alcance.")
        AddHandler btPendienteTecnico.Click, AddressOf OnPendienteTecnico
        flpPend.Controls.Add(btPendienteTecnico)

        tlpBotones.Controls.Add(chkWeldingCompleto, 0, 0)
        tlpBotones.Controls.Add(flp2, 0, 1)
        tlpBotones.Controls.Add(flpPend, 0, 2)
        tlp.Controls.Add(gbUbic, 0, 0)
        tlp.Controls.Add(gbTec, 1, 0)
        tlp.Controls.Add(gbNombreAlcance, 2, 0)
        tlp.Controls.Add(gbFecha, 3, 0)
        tlp.Controls.Add(ConstruirGroupBoxOpciones(), 4, 0)
        tlp.Controls.Add(tlpBotones, 5, 0)
        Return tlp
    End Function

    Private Function ConstruirFilaCombos() As Control
        Dim tlp As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 9,
            .RowCount = 1,
            .Padding = New Padding(0, 2, 0, 0)
        }
        For i As Integer = 0 To 8
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 11.111111F))
        Next
        AddHandler tlp.SizeChanged, AddressOf OnFilaFiltrosSizeChanged

        clbArea = CrearClbFiltro()
        clbCircuito = CrearClbFiltro()
        clbIsometrico = CrearClbFiltro()
        clbNotas = CrearClbFiltro()
        clbMaterial = CrearClbFiltro()
        clbDiametro = CrearClbFiltro()
        clbSchedule = CrearClbFiltro()
        clbEspecificacion = CrearClbFiltro()
        clbTipoUnion = CrearClbFiltro()

        _catNotas = New List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo) From {
            New PorcentajeEndAlcanceConsultas.ItemCatalogo() With {.Id = 0, .Cod = "C"},
            New PorcentajeEndAlcanceConsultas.ItemCatalogo() With {.Id = 0, .Cod = "W"},
            New PorcentajeEndAlcanceConsultas.ItemCatalogo() With {.Id = 0, .Cod = "F"},
            New PorcentajeEndAlcanceConsultas.ItemCatalogo() With {.Id = 0, .Cod = "P"},
            New PorcentajeEndAlcanceConsultas.ItemCatalogo() With {.Id = 0, .Cod = "R"}
        }

        For Each nota In _catNotas
            clbNotas.Items.Add(nota, False)
        Next

        Dim gbCircuito = ConstruirFiltroBuscable("Circuito", "circuito", clbCircuito, _filtroCircuito, "Limita el resultado a las uniones de los circuitos marcados. Ninguno marcado = todos.")
        Dim gbIsometrico = ConstruirFiltroBuscable("Isométrico", "isométrico", clbIsometrico, _filtroIsometrico, "Limita el resultado a las uniones de los isométricos marcados. Ninguno marcado = todos.")
        cboDiametroClase = CrearComboClaseFiltro(New String() {"(Manual)", "≤ 6""", "> 6"""})
        AddHandler cboDiametroClase.SelectedIndexChanged, AddressOf OnDiametroClaseChanged
        AddHandler clbDiametro.ItemCheck, AddressOf OnDiametroItemCheck

        cboEspecTt = CrearComboClaseFiltro(New String() {"(Manual)", "CON TT", "SIN TT"})
        AddHandler cboEspecTt.SelectedIndexChanged, AddressOf OnEspecTtChanged
        AddHandler clbEspecificacion.ItemCheck, AddressOf OnEspecItemCheck

        For Each clb In {clbArea, clbNotas, clbMaterial, clbDiametro, clbSchedule, clbEspecificacion, clbTipoUnion}
            AddHandler clb.ItemCheck, AddressOf OnFiltroFacetaItemCheck
        Next

        tlp.Controls.Add(EnvolverControlFiltro("Área", clbArea, Nothing, True, Nothing), 0, 0)
        tlp.Controls.Add(gbCircuito, 1, 0)
        tlp.Controls.Add(gbIsometrico, 2, 0)
        tlp.Controls.Add(EnvolverControlFiltro("Notas", clbNotas, Nothing, False, Nothing), 3, 0)
        tlp.Controls.Add(EnvolverControlFiltro("Material", clbMaterial, Nothing, True, Nothing), 4, 0)
        tlp.Controls.Add(EnvolverControlFiltro("Diámetro (multi)", clbDiametro, cboDiametroClase, False, Nothing), 5, 0)
        tlp.Controls.Add(EnvolverControlFiltro("Schedule", clbSchedule, Nothing, True, Nothing), 6, 0)
        tlp.Controls.Add(EnvolverControlFiltro("Especificación (multi)", clbEspecificacion, cboEspecTt, False, Nothing), 7, 0)
        tlp.Controls.Add(EnvolverControlFiltro("Tipo unión", clbTipoUnion, Nothing, True, Nothing), 8, 0)

        _filaFiltrosMulti = tlp
        Return tlp
    End Function

End Class
