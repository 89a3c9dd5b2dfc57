<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTrasvase
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.btnVolver = New System.Windows.Forms.MenuItem
        Me.senseHeaderCtrl = New BribeRia.SenseSDK.SenseHeaderControl
        Me.senseListCtrl = New BribeRia.SenseSDK.SenseListControl
        Me.lblTipo = New System.Windows.Forms.Label
        Me.cbTipo = New BribeRia.SenseSDK.SenseComboControl
        Me.lblDepositos = New System.Windows.Forms.Label
        Me.lbl1 = New System.Windows.Forms.Label
        Me.lbl2 = New System.Windows.Forms.Label
        Me.lbl3 = New System.Windows.Forms.Label
        Me.lbl4 = New System.Windows.Forms.Label
        Me.chkDeposito1 = New System.Windows.Forms.CheckBox
        Me.chkDeposito2 = New System.Windows.Forms.CheckBox
        Me.chkDeposito3 = New System.Windows.Forms.CheckBox
        Me.chkDeposito4 = New System.Windows.Forms.CheckBox
        Me.lblCisterna = New System.Windows.Forms.Label
        Me.txtCisterna = New BribeRia.SenseSDK.SenseTextboxControl
        Me.lblLitros = New System.Windows.Forms.Label
        Me.txtLitros = New BribeRia.SenseSDK.SenseTextboxControl
        Me.btnGuardar = New BribeRia.SenseSDK.SenseButtonControl
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.btnVolver)
        '
        'btnVolver
        '
        Me.btnVolver.Text = "<< Volver"
        '
        'senseHeaderCtrl
        '
        Me.senseHeaderCtrl.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.senseHeaderCtrl.Dock = System.Windows.Forms.DockStyle.Top
        Me.senseHeaderCtrl.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.senseHeaderCtrl.ForeColor = System.Drawing.Color.Black
        Me.senseHeaderCtrl.Name = "senseHeaderCtrl"
        Me.senseHeaderCtrl.Size = New System.Drawing.Size(240, 25)
        Me.senseHeaderCtrl.Text = "Trasvase/Enlace/Descarga"
        '
        'senseListCtrl
        '
        Me.senseListCtrl.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.senseListCtrl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.senseListCtrl.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.senseListCtrl.ForeColor = System.Drawing.Color.Black
        Me.senseListCtrl.Name = "senseListCtrl"
        '
        'lblTipo
        '
        Me.lblTipo.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblTipo.ForeColor = System.Drawing.Color.Black
        Me.lblTipo.Location = New System.Drawing.Point(7, 56)
        Me.lblTipo.Name = "lblTipo"
        Me.lblTipo.Size = New System.Drawing.Size(60, 20)
        Me.lblTipo.Text = "Tipo:"
        '
        'cbTipo
        '
        Me.cbTipo.Location = New System.Drawing.Point(95, 52)
        Me.cbTipo.MaxDropdowns = 3
        Me.cbTipo.Name = "cbTipo"
        Me.cbTipo.Size = New System.Drawing.Size(138, 28)
        Me.cbTipo.TabIndex = 1
        '
        'lblDepositos
        '
        Me.lblDepositos.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblDepositos.ForeColor = System.Drawing.Color.Black
        Me.lblDepositos.Location = New System.Drawing.Point(7, 108)
        Me.lblDepositos.Name = "lblDepositos"
        Me.lblDepositos.Size = New System.Drawing.Size(76, 20)
        Me.lblDepositos.Text = "Depositos:"
        '
        'lbl1
        '
        Me.lbl1.Location = New System.Drawing.Point(97, 88)
        Me.lbl1.Name = "lbl1"
        Me.lbl1.Size = New System.Drawing.Size(22, 20)
        Me.lbl1.Text = "1"
        '
        'lbl2
        '
        Me.lbl2.Location = New System.Drawing.Point(126, 88)
        Me.lbl2.Name = "lbl2"
        Me.lbl2.Size = New System.Drawing.Size(22, 20)
        Me.lbl2.Text = "2"
        '
        'lbl3
        '
        Me.lbl3.Location = New System.Drawing.Point(157, 88)
        Me.lbl3.Name = "lbl3"
        Me.lbl3.Size = New System.Drawing.Size(22, 20)
        Me.lbl3.Text = "3"
        '
        'lbl4
        '
        Me.lbl4.Location = New System.Drawing.Point(188, 88)
        Me.lbl4.Name = "lbl4"
        Me.lbl4.Size = New System.Drawing.Size(22, 20)
        Me.lbl4.Text = "4"
        '
        'chkDeposito1
        '
        Me.chkDeposito1.Location = New System.Drawing.Point(96, 108)
        Me.chkDeposito1.Name = "chkDeposito1"
        Me.chkDeposito1.Size = New System.Drawing.Size(23, 20)
        Me.chkDeposito1.TabIndex = 2
        '
        'chkDeposito2
        '
        Me.chkDeposito2.Location = New System.Drawing.Point(125, 108)
        Me.chkDeposito2.Name = "chkDeposito2"
        Me.chkDeposito2.Size = New System.Drawing.Size(23, 20)
        Me.chkDeposito2.TabIndex = 3
        '
        'chkDeposito3
        '
        Me.chkDeposito3.Location = New System.Drawing.Point(156, 108)
        Me.chkDeposito3.Name = "chkDeposito3"
        Me.chkDeposito3.Size = New System.Drawing.Size(23, 20)
        Me.chkDeposito3.TabIndex = 4
        '
        'chkDeposito4
        '
        Me.chkDeposito4.Location = New System.Drawing.Point(187, 108)
        Me.chkDeposito4.Name = "chkDeposito4"
        Me.chkDeposito4.Size = New System.Drawing.Size(23, 20)
        Me.chkDeposito4.TabIndex = 5
        '
        'lblCisterna
        '
        Me.lblCisterna.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblCisterna.ForeColor = System.Drawing.Color.Black
        Me.lblCisterna.Location = New System.Drawing.Point(7, 144)
        Me.lblCisterna.Name = "lblCisterna"
        Me.lblCisterna.Size = New System.Drawing.Size(110, 20)
        Me.lblCisterna.Text = "Cist. destino:"
        '
        'txtCisterna
        '
        Me.txtCisterna.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.txtCisterna.Location = New System.Drawing.Point(123, 138)
        Me.txtCisterna.Name = "txtCisterna"
        Me.txtCisterna.Size = New System.Drawing.Size(110, 26)
        Me.txtCisterna.TabIndex = 6
        '
        'lblLitros
        '
        Me.lblLitros.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblLitros.ForeColor = System.Drawing.Color.Black
        Me.lblLitros.Location = New System.Drawing.Point(7, 178)
        Me.lblLitros.Name = "lblLitros"
        Me.lblLitros.Size = New System.Drawing.Size(110, 20)
        Me.lblLitros.Text = "Litros:"
        '
        'txtLitros
        '
        Me.txtLitros.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.txtLitros.Location = New System.Drawing.Point(123, 172)
        Me.txtLitros.Name = "txtLitros"
        Me.txtLitros.Size = New System.Drawing.Size(110, 26)
        Me.txtLitros.TabIndex = 7
        '
        'btnGuardar
        '
        Me.btnGuardar.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnGuardar.Location = New System.Drawing.Point(84, 220)
        Me.btnGuardar.Name = "btnGuardar"
        Me.btnGuardar.Size = New System.Drawing.Size(72, 28)
        Me.btnGuardar.TabIndex = 8
        Me.btnGuardar.Text = "Guardar"
        '
        'frmTrasvase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.btnGuardar)
        Me.Controls.Add(Me.txtLitros)
        Me.Controls.Add(Me.lblLitros)
        Me.Controls.Add(Me.txtCisterna)
        Me.Controls.Add(Me.lblCisterna)
        Me.Controls.Add(Me.chkDeposito4)
        Me.Controls.Add(Me.chkDeposito3)
        Me.Controls.Add(Me.chkDeposito2)
        Me.Controls.Add(Me.chkDeposito1)
        Me.Controls.Add(Me.lbl4)
        Me.Controls.Add(Me.lbl3)
        Me.Controls.Add(Me.lbl2)
        Me.Controls.Add(Me.lbl1)
        Me.Controls.Add(Me.lblDepositos)
        Me.Controls.Add(Me.cbTipo)
        Me.Controls.Add(Me.lblTipo)
        Me.Controls.Add(Me.senseListCtrl)
        Me.Controls.Add(Me.senseHeaderCtrl)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmTrasvase"
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents senseHeaderCtrl As BribeRia.SenseSDK.SenseHeaderControl
    Private WithEvents senseListCtrl As BribeRia.SenseSDK.SenseListControl
    Friend WithEvents btnVolver As System.Windows.Forms.MenuItem
    Friend WithEvents lblTipo As System.Windows.Forms.Label
    Friend WithEvents lblDepositos As System.Windows.Forms.Label
    Friend WithEvents lbl1 As System.Windows.Forms.Label
    Friend WithEvents lbl2 As System.Windows.Forms.Label
    Friend WithEvents lbl3 As System.Windows.Forms.Label
    Friend WithEvents lbl4 As System.Windows.Forms.Label
    Friend WithEvents lblCisterna As System.Windows.Forms.Label
    Friend WithEvents lblLitros As System.Windows.Forms.Label
    Public WithEvents cbTipo As BribeRia.SenseSDK.SenseComboControl
    Public WithEvents chkDeposito1 As System.Windows.Forms.CheckBox
    Public WithEvents chkDeposito2 As System.Windows.Forms.CheckBox
    Public WithEvents chkDeposito3 As System.Windows.Forms.CheckBox
    Public WithEvents chkDeposito4 As System.Windows.Forms.CheckBox
    Public WithEvents txtCisterna As BribeRia.SenseSDK.SenseTextboxControl
    Public WithEvents txtLitros As BribeRia.SenseSDK.SenseTextboxControl
    Public WithEvents btnGuardar As BribeRia.SenseSDK.SenseButtonControl
End Class
