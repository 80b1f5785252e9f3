<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Panel_Inicio
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btn_autenticar = New System.Windows.Forms.Button()
        Me.btn_entorno = New System.Windows.Forms.Button()
        Me.email = New System.Windows.Forms.TextBox()
        Me.password = New System.Windows.Forms.TextBox()
        Me.chk_recordar_credenciales = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackgroundImage = Nothing
        Me.TableLayoutPanel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(245, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Label2, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_autenticar, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_entorno, 2, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.email, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.password, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.chk_recordar_credenciales, 0, 3)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 5
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 39.5!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 39.5!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(846, 536)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Bold)
        Me.Label1.Location = New System.Drawing.Point(3, 211)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(275, 37)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Usuario"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Bold)
        Me.Label2.Location = New System.Drawing.Point(3, 248)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(275, 37)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Contraseña"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btn_autenticar
        '
        Me.btn_autenticar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_autenticar.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold)
        Me.btn_autenticar.Location = New System.Drawing.Point(284, 288)
        Me.btn_autenticar.Name = "btn_autenticar"
        Me.btn_autenticar.Size = New System.Drawing.Size(276, 31)
        Me.btn_autenticar.TabIndex = 2
        Me.btn_autenticar.Text = "Entrar"
        Me.btn_autenticar.UseVisualStyleBackColor = True
        '
        'btn_entorno
        '
        Me.btn_entorno.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_entorno.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold)
        Me.btn_entorno.Location = New System.Drawing.Point(566, 288)
        Me.btn_entorno.Name = "btn_entorno"
        Me.btn_entorno.Size = New System.Drawing.Size(277, 31)
        Me.btn_entorno.TabIndex = 3
        Me.btn_entorno.Text = "modo pruebas"
        Me.btn_entorno.UseVisualStyleBackColor = True
        '
        'email
        '
        Me.email.Dock = System.Windows.Forms.DockStyle.Fill
        Me.email.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Bold)
        Me.email.Location = New System.Drawing.Point(284, 214)
        Me.email.Name = "email"
        Me.email.Size = New System.Drawing.Size(276, 44)
        Me.email.TabIndex = 4
        '
        'password
        '
        Me.password.Dock = System.Windows.Forms.DockStyle.Fill
        Me.password.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Bold)
        Me.password.Location = New System.Drawing.Point(284, 251)
        Me.password.Name = "password"
        Me.password.Size = New System.Drawing.Size(276, 44)
        Me.password.TabIndex = 5
        Me.password.UseSystemPasswordChar = True
        '
        'chk_recordar_credenciales
        '
        Me.chk_recordar_credenciales.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.chk_recordar_credenciales.AutoSize = True
        Me.chk_recordar_credenciales.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold)
        Me.chk_recordar_credenciales.Location = New System.Drawing.Point(45, 294)
        Me.chk_recordar_credenciales.Name = "chk_recordar_credenciales"
        Me.chk_recordar_credenciales.Size = New System.Drawing.Size(233, 21)
        Me.chk_recordar_credenciales.TabIndex = 6
        Me.chk_recordar_credenciales.Text = "Recordar 3 días en este equipo"
        Me.chk_recordar_credenciales.UseVisualStyleBackColor = True
        '
        'Panel_Inicio
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(245, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(846, 536)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "Panel_Inicio"
        Me.Tag = "no_cerrar"
        Me.Text = "Panel_Inicio"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents btn_autenticar As Button
    Friend WithEvents btn_entorno As Button
    Friend WithEvents email As TextBox
    Friend WithEvents password As TextBox
    Friend WithEvents chk_recordar_credenciales As CheckBox
End Class
