' Builds, in code, a modal dialog for registering a technician employee and returns the new code
' and display text through Resultado. The nationality text chooses which document fields are
' shown. For a Spanish nationality the user enters a DNI number, or an NIE number with an X/Y/Z
' prefix, and the check letter is filled in through EmpleadoDniUtil unless manual entry is ticked.
' For any other nationality a free-text document is used instead. OnGuardar validates the input,
' composes the document with EmpleadoDniUtil.ComponerDniSf and creates the employee through
' PorcentajeEndAsuntoConsultas, closing with OK only when a positive code comes back.
Imports MySqlConnector

Partial Public NotInheritable Class EmpleadoAltaTecnicoDlg

  ''' <summary>
  ''' Filled by OnGuardar only after the employee has been created; callers read it once ShowDialog
  ''' returns OK.
  ''' </summary>
  Public Class ResultadoAlta
    Public Property CodEmpleado As Integer
    Public Property TextoEmpleado As String = ""
    Public Property MensajeError As String = ""
  End Class

  ''' <summary>
  ''' A null argument becomes an empty string and surrounding spaces are trimmed; the value is
  ''' passed unchanged to the create call.
  ''' </summary>
  Private ReadOnly _authId As String
  ''' <summary>
  ''' While this is set, OnNumeroChanged returns at once; ActualizarLetraAutomatica sets it only
  ''' around its write to the letter box.
  ''' </summary>
  Private _suprimirAutoLetra As Boolean

  Public ReadOnly Property Resultado As New ResultadoAlta

  ''' <summary>
  ''' Owner is assigned before Inicializar, so CenterParent can centre the dialog over it.
  ''' </summary>
  Public Sub New(authId As String, Optional owner As Form = Nothing)
    _authId = If(authId, "").Trim
    If owner IsNot Nothing Then
      Me.Owner = owner
    End If
    Inicializar()
  End Sub

  Private Sub Inicializar()
    Me.Text = "Nuevo empleado (técnico)"
    Me.FormBorderStyle = FormBorderStyle.FixedDialog
    Me.StartPosition = FormStartPosition.CenterParent
    Me.MinimizeBox = False
    Me.MaximizeBox = False
    Me.ClientSize = New Size(520, 320)

    ' Rows are spaced 34 pixels apart, so Nombre, Apellidos, Nacionalidad and the number row land
    ' at y = 16, 50, 84 and 118. The checkbox is at 152, the foreign document at 180 and the
    ' buttons at 220, inside the 320-pixel client height.
    Dim y As Integer = 16
    AgregarCampo("Nombre", txtNombre, y)
    y += 34
    AgregarCampo("Apellidos", txtApellidos, y)
    y += 34

    Dim lblNacio As New Label With {.Text = "Nacionalidad", .Location = New Point(16, y + 4), .AutoSize = True}
    ' DropDown rather than DropDownList, so a nationality outside the three items can be typed,
    ' and each keystroke raises TextChanged.
    cboNacionalidad.DropDownStyle = ComboBoxStyle.DropDown
    cboNacionalidad.Location = New Point(140, y)
    cboNacionalidad.Width = 360
    cboNacionalidad.Items.AddRange(New Object() {"ESPAÑA", "PORTUGAL", "OTRO"})
    cboNacionalidad.Text = "ESPAÑA"
    AddHandler cboNacionalidad.TextChanged, AddressOf OnNacionalidadChanged
    Me.Controls.Add(lblNacio)
    Me.Controls.Add(cboNacionalidad)
    y += 34

    lblNumero.Text = "Número DNI"
    lblNumero.Location = New Point(16, y + 4)
    lblNumero.AutoSize = True
    txtNumero.Location = New Point(140, y)
    txtNumero.Width = 120
    txtNumero.MaxLength = 8
    AddHandler txtNumero.TextChanged, AddressOf OnNumeroChanged

    lblPref.Text = "Pref. NIE"
    lblPref.Location = New Point(270, y + 4)
    lblPref.AutoSize = True
    ' The empty first item means no prefix, which is treated as a DNI; X, Y or Z switch to NIE
    ' handling.
    cboPrefNie.DropDownStyle = ComboBoxStyle.DropDownList
    cboPrefNie.Location = New Point(330, y)
    cboPrefNie.Width = 56
    cboPrefNie.Items.AddRange(New Object() {"", "X", "Y", "Z"})
    cboPrefNie.SelectedIndex = 0
    AddHandler cboPrefNie.SelectedIndexChanged, AddressOf OnNumeroChanged

    lblLetra.Text = "Letra"
    lblLetra.Location = New Point(396, y + 4)
    lblLetra.AutoSize = True
    txtLetra.Location = New Point(440, y)
    txtLetra.Width = 28
    txtLetra.MaxLength = 1
    ' Read-only until "Letra manual" is ticked, so the computed letter cannot be edited by
    ' accident.
    txtLetra.ReadOnly = True
    Me.Controls.AddRange(New Control() {lblNumero, txtNumero, lblPref, cboPrefNie, lblLetra, txtLetra})
    y += 34

    chkLetraManual.Text = "Letra manual (extranjero residente / corrección)"
    chkLetraManual.Location = New Point(140, y)
    chkLetraManual.AutoSize = True
    AddHandler chkLetraManual.CheckedChanged,
      Sub(s, e)
        txtLetra.ReadOnly = Not chkLetraManual.Checked
        ' Unticking throws away any hand-typed letter and recomputes it from the number and
        ' prefix.
        If Not chkLetraManual.Checked Then
          ActualizarLetraAutomatica()
        End If
      End Sub
    Me.Controls.Add(chkLetraManual)
    y += 28

    lblDocExt.Text = "Documento (no español)"
    lblDocExt.Location = New Point(16, y + 4)
    lblDocExt.AutoSize = True
    txtDocumentoExtranjero.Location = New Point(140, y)
    txtDocumentoExtranjero.Width = 360
    Me.Controls.Add(lblDocExt)
    Me.Controls.Add(txtDocumentoExtranjero)
    y += 40

    Dim btnGuardar As New Button With {.Text = "Guardar", .Location = New Point(320, y), .Width = 90}
    ' Setting DialogResult.Cancel on the button closes the modal dialog without running any save
    ' logic.
    Dim btnCancelar As New Button With {.Text = "Cancelar", .Location = New Point(410, y), .Width = 90, .DialogResult = DialogResult.Cancel}
    AddHandler btnGuardar.Click, AddressOf OnGuardar
    Me.Controls.Add(btnGuardar)
    Me.Controls.Add(btnCancelar)
    Me.AcceptButton = btnGuardar
    Me.CancelButton = btnCancelar

    ' Runs once at the end of setup, so field visibility and the number label match the default
    ' nationality text before the form is shown.
    OnNacionalidadChanged(Me, EventArgs.Empty)
  End Sub

  Private Sub AgregarCampo(etiqueta As String, txt As TextBox, y As Integer)
    Dim lbl As New Label With {.Text = etiqueta, .Location = New Point(16, y + 4), .AutoSize = True}
    txt.Location = New Point(140, y)
    txt.Width = 360
    Me.Controls.Add(lbl)
    Me.Controls.Add(txt)
  End Sub

  Private Sub OnNacionalidadChanged(sender As Object, e As EventArgs)
    ' Every change of nationality text toggles between the DNI/NIE group and the foreign-document
    ' box; the two groups are never shown together.
    Dim esEsp As Boolean = EmpleadoDniUtil.EsNacionalidadEspanola(cboNacionalidad.Text)
    lblNumero.Visible = esEsp
    txtNumero.Visible = esEsp
    lblPref.Visible = esEsp
    cboPrefNie.Visible = esEsp
    lblLetra.Visible = esEsp
    txtLetra.Visible = esEsp
    chkLetraManual.Visible = esEsp
    lblDocExt.Visible = Not esEsp
    txtDocumentoExtranjero.Visible = Not esEsp

    If esEsp Then
      lblNumero.Text = If(EsNieSeleccionado(), "Número NIE (7)", "Número DNI (8)")
      ' An NIE takes 7 digits after its prefix letter and a DNI takes 8, so label and limit follow
      ' the prefix.
      txtNumero.MaxLength = If(EsNieSeleccionado(), 7, 8)
      ActualizarLetraAutomatica()
    End If
  End Sub

  Private Function EsNieSeleccionado() As Boolean
    ' Convert.ToString returns an empty string when nothing is selected, which counts as no
    ' prefix.
    Dim pref As String = Convert.ToString(cboPrefNie.SelectedItem, Globalization.CultureInfo.InvariantCulture)
    Return pref = "X" OrElse pref = "Y" OrElse pref = "Z"
  End Function

  Private Sub OnNumeroChanged(sender As Object, e As EventArgs)
    If _suprimirAutoLetra Then Exit Sub
    ' Re-running the nationality handler refreshes the DNI/NIE label and length limit when the
    ' prefix changes.
    OnNacionalidadChanged(Me, EventArgs.Empty)
    ActualizarLetraAutomatica()
  End Sub

  Private Sub ActualizarLetraAutomatica()
    ' With manual entry ticked, whatever the user typed is kept.
    If chkLetraManual.Checked Then Exit Sub
    Dim pref As String = Convert.ToString(cboPrefNie.SelectedItem, Globalization.CultureInfo.InvariantCulture)
    Dim letra As String
    If EsNieSeleccionado() Then
      letra = EmpleadoDniUtil.CalcularLetraNie(pref, txtNumero.Text)
    Else
      letra = EmpleadoDniUtil.CalcularLetraDni(txtNumero.Text)
    End If
    _suprimirAutoLetra = True
    Try
      txtLetra.Text = letra
    Finally
      _suprimirAutoLetra = False
    End Try
  End Sub

  Private Sub OnGuardar(sender As Object, e As EventArgs)
    Dim nombre As String = txtNombre.Text.Trim
    Dim apellidos As String = txtApellidos.Text.Trim
    Dim nacio As String = cboNacionalidad.Text.Trim

    ' Trimmed values are checked, so entries made only of spaces are rejected.
    If nombre.Length = 0 OrElse apellidos.Length = 0 OrElse nacio.Length = 0 Then
      MessageBox.Show(Me, "Indique nombre, apellidos y nacionalidad.", Me.Text,
                      MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      Exit Sub
    End If

    Dim esEsp As Boolean = EmpleadoDniUtil.EsNacionalidadEspanola(nacio)
    Dim pref As String = Convert.ToString(cboPrefNie.SelectedItem, Globalization.CultureInfo.InvariantCulture)
    ' Upper-casing lets a hand-typed lowercase letter be accepted.
    Dim letraForm As String = txtLetra.Text.Trim.ToUpperInvariant

    Dim docSf As String = EmpleadoDniUtil.ComponerDniSf(esEsp, pref, txtNumero.Text, letraForm,
                                                         txtDocumentoExtranjero.Text)
    ' An empty composed document is treated as invalid, whichever nationality branch produced it.
    If docSf.Length = 0 Then
      MessageBox.Show(Me, "Indique un documento de identidad válido.", Me.Text,
                      MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      Exit Sub
    End If

    If esEsp AndAlso letraForm.Length = 0 Then
      MessageBox.Show(Me, "Indique la letra del DNI/NIE.", Me.Text,
                      MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      Exit Sub
    End If

    ' Substring keeps at most one character, because MaxLength only limits typing and not text set
    ' from code.
    Dim tipoId As String = If(esEsp AndAlso letraForm.Length > 0, letraForm.Substring(0, 1), "")
    ' For non-Spanish employees the composed document is also passed as the notes value; Spanish
    ' employees get an empty note.
    Dim notasES As String = If(esEsp, "", docSf)

    Dim err As String = ""
    Dim cod As Integer =
      PorcentajeEndAsuntoConsultas.CrearEmpleadoTecnicoEnd(nombre, apellidos, nacio, docSf, tipoId, notasES,
                                                          _authId, err)
    ' A code of zero or less means failure; the fallback text applies when err is Nothing or empty.
    If cod <= 0 Then
      MessageBox.Show(Me, If(String.IsNullOrEmpty(err), "No se pudo crear el empleado.", err), Me.Text,
                      MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      Exit Sub
    End If

    ' TextoEmpleado is looked up again by code so callers get the text stored for the new employee
    ' rather than the typed names.
    Me.Resultado.CodEmpleado = cod
    Me.Resultado.TextoEmpleado = PorcentajeEndAsuntoConsultas.TextoEmpleadoPorCodigo(cod)
    Me.DialogResult = DialogResult.OK
    Me.Close()
  End Sub

End Class
