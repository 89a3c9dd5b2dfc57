<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInicio
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmInicio))
        Me.mnInicio = New System.Windows.Forms.MainMenu()
        Me.mnSalir = New System.Windows.Forms.MenuItem()
        Me.mnModoApp = New System.Windows.Forms.MenuItem()
        Me.btnEntrar = New BribeRia.SenseSDK.SenseButtonControl()
        Me.senseHeaderCtrl = New BribeRia.SenseSDK.SenseHeaderControl()
        Me.txtLogin = New BribeRia.SenseSDK.SenseTextboxControl()
        Me.txtPass = New BribeRia.SenseSDK.SenseTextboxControl()
        Me.lblUsuario = New System.Windows.Forms.Label()
        Me.lblPass = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.SuspendLayout()
        '
        'mnInicio
        '
        Me.mnInicio.MenuItems.Add(Me.mnSalir)
        Me.mnInicio.MenuItems.Add(Me.mnModoApp)
        '
        'mnSalir
        '
        Me.mnSalir.Text = "Apagar"
        '
        'mnModoApp
        '
        Me.mnModoApp.Text = "Backup"
        '
        'btnEntrar
        '
        Me.btnEntrar.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btnEntrar.Location = New System.Drawing.Point(78, 228)
        Me.btnEntrar.Name = "btnEntrar"
        Me.btnEntrar.Size = New System.Drawing.Size(72, 28)
        Me.btnEntrar.TabIndex = 3
        Me.btnEntrar.Text = "Entrar"
        '
        'senseHeaderCtrl
        '
        Me.senseHeaderCtrl.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.senseHeaderCtrl.Dock = System.Windows.Forms.DockStyle.Top
        Me.senseHeaderCtrl.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Bold)
        Me.senseHeaderCtrl.ForeColor = System.Drawing.Color.Black
        Me.senseHeaderCtrl.Location = New System.Drawing.Point(0, 0)
        Me.senseHeaderCtrl.Name = "senseHeaderCtrl"
        Me.senseHeaderCtrl.Size = New System.Drawing.Size(240, 25)
        Me.senseHeaderCtrl.TabIndex = 10
        Me.senseHeaderCtrl.Text = "TRANSPORTES EJEMPLO"
        '
        'txtLogin
        '
        Me.txtLogin.AcceptsReturn = True
        Me.txtLogin.AcceptsTab = True
        Me.txtLogin.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.txtLogin.HideSelection = True
        Me.txtLogin.Location = New System.Drawing.Point(9, 123)
        Me.txtLogin.MaxLength = 32767
        Me.txtLogin.Multiline = False
        Me.txtLogin.Name = "txtLogin"
        Me.txtLogin.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtLogin.ReadOnly = False
        Me.txtLogin.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.txtLogin.Size = New System.Drawing.Size(223, 26)
        Me.txtLogin.TabIndex = 1
        Me.txtLogin.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtLogin.WordWrap = False
        '
        'txtPass
        '
        Me.txtPass.AcceptsReturn = True
        Me.txtPass.AcceptsTab = True
        Me.txtPass.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.txtPass.HideSelection = True
        Me.txtPass.Location = New System.Drawing.Point(9, 181)
        Me.txtPass.MaxLength = 32767
        Me.txtPass.Multiline = False
        Me.txtPass.Name = "txtPass"
        Me.txtPass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPass.ReadOnly = False
        Me.txtPass.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.txtPass.Size = New System.Drawing.Size(223, 26)
        Me.txtPass.TabIndex = 2
        Me.txtPass.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtPass.WordWrap = False
        '
        'lblUsuario
        '
        Me.lblUsuario.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblUsuario.Location = New System.Drawing.Point(9, 104)
        Me.lblUsuario.Name = "lblUsuario"
        Me.lblUsuario.Size = New System.Drawing.Size(100, 16)
        Me.lblUsuario.Text = "Usuario:"
        '
        'lblPass
        '
        Me.lblPass.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblPass.Location = New System.Drawing.Point(9, 162)
        Me.lblPass.Name = "lblPass"
        Me.lblPass.Size = New System.Drawing.Size(107, 16)
        Me.lblPass.Text = "Contraseña:"
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(86, 31)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(64, 70)
        '
        'frmInicio
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lblPass)
        Me.Controls.Add(Me.lblUsuario)
        Me.Controls.Add(Me.txtPass)
        Me.Controls.Add(Me.txtLogin)
        Me.Controls.Add(Me.senseHeaderCtrl)
        Me.Controls.Add(Me.btnEntrar)
        Me.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Menu = Me.mnInicio
        Me.Name = "frmInicio"
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents mnInicio As System.Windows.Forms.MainMenu
    Friend WithEvents mnSalir As System.Windows.Forms.MenuItem
    Private WithEvents senseHeaderCtrl As BribeRia.SenseSDK.SenseHeaderControl
    Private WithEvents txtLogin As BribeRia.SenseSDK.SenseTextboxControl
    Private WithEvents txtPass As BribeRia.SenseSDK.SenseTextboxControl
    Friend WithEvents lblUsuario As System.Windows.Forms.Label
    Friend WithEvents lblPass As System.Windows.Forms.Label
    Public WithEvents btnEntrar As BribeRia.SenseSDK.SenseButtonControl
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents mnModoApp As System.Windows.Forms.MenuItem

End Class
