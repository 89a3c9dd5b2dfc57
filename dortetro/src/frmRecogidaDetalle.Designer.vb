<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRecogidaDetalle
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRecogidaDetalle))
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.mnMenu = New System.Windows.Forms.MenuItem
        Me.mnRecargar = New System.Windows.Forms.MenuItem
        Me.mnTrasvase = New System.Windows.Forms.MenuItem
        Me.mnImprimir = New System.Windows.Forms.MenuItem
        Me.mnCerrarRecogida = New System.Windows.Forms.MenuItem
        Me.mnActualizar = New System.Windows.Forms.MenuItem
        Me.mnCerrarSesion = New System.Windows.Forms.MenuItem
        Me.mnSalir = New System.Windows.Forms.MenuItem
        Me.btnVolver = New System.Windows.Forms.MenuItem
        Me.ssHRecogidaDetalle = New BribeRia.SenseSDK.SenseHeaderControl
        Me.senseListCtrl = New BribeRia.SenseSDK.SenseListControl
        Me.lblSimogan = New System.Windows.Forms.Label
        Me.lblIncidencias = New System.Windows.Forms.Label
        Me.cbIncidencias = New BribeRia.SenseSDK.SenseComboControl
        Me.chkMuestra = New System.Windows.Forms.CheckBox
        Me.lblMuestra = New System.Windows.Forms.Label
        Me.lblTemperatura = New System.Windows.Forms.Label
        Me.txtTemperatura = New BribeRia.SenseSDK.SenseTextboxControl
        Me.lblDeposito = New System.Windows.Forms.Label
        Me.lbl4 = New System.Windows.Forms.Label
        Me.lbl3 = New System.Windows.Forms.Label
        Me.lbl2 = New System.Windows.Forms.Label
        Me.lbl1 = New System.Windows.Forms.Label
        Me.chkDeposito4 = New System.Windows.Forms.CheckBox
        Me.chkDeposito3 = New System.Windows.Forms.CheckBox
        Me.chkDeposito2 = New System.Windows.Forms.CheckBox
        Me.chkDeposito1 = New System.Windows.Forms.CheckBox
        Me.lblDepositos = New System.Windows.Forms.Label
        Me.txtLitros = New BribeRia.SenseSDK.SenseTextboxControl
        Me.lblLitros = New System.Windows.Forms.Label
        Me.btnImprimir = New BribeRia.SenseSDK.SenseButtonControl
        Me.btnGuardar = New BribeRia.SenseSDK.SenseButtonControl
        Me.cbSimogan = New BribeRia.SenseSDK.SenseComboControl
        Me.txtCodMuestra = New BribeRia.SenseSDK.SenseTextboxControl
        Me.lblCodMuestra = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.mnMenu)
        Me.mainMenu1.MenuItems.Add(Me.btnVolver)
        '
        'mnMenu
        '
        Me.mnMenu.MenuItems.Add(Me.mnRecargar)
        Me.mnMenu.MenuItems.Add(Me.mnTrasvase)
        Me.mnMenu.MenuItems.Add(Me.mnImprimir)
        Me.mnMenu.MenuItems.Add(Me.mnCerrarRecogida)
        Me.mnMenu.MenuItems.Add(Me.mnActualizar)
        Me.mnMenu.MenuItems.Add(Me.mnCerrarSesion)
        Me.mnMenu.MenuItems.Add(Me.mnSalir)
        Me.mnMenu.Text = "Menu"
        '
        'mnRecargar
        '
        Me.mnRecargar.Text = "Recargar Contenido"
        '
        'mnTrasvase
        '
        Me.mnTrasvase.Text = "Trasvase/Enlace/Descarga"
        '
        'mnImprimir
        '
        Me.mnImprimir.Text = "Imprimir Ruta Día"
        '
        'mnCerrarRecogida
        '
        Me.mnCerrarRecogida.Text = "Cerrar Recogida"
        '
        'mnActualizar
        '
        Me.mnActualizar.Text = "Actualizar Datos"
        '
        'mnCerrarSesion
        '
        Me.mnCerrarSesion.Text = "Cerrar Sesión"
        '
        'mnSalir
        '
        Me.mnSalir.Text = "Apagar"
        '
        'btnVolver
        '
        Me.btnVolver.Text = "<< Volver"
        '
        'ssHRecogidaDetalle
        '
        Me.ssHRecogidaDetalle.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.ssHRecogidaDetalle.Dock = System.Windows.Forms.DockStyle.Top
        Me.ssHRecogidaDetalle.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.ssHRecogidaDetalle.ForeColor = System.Drawing.Color.Black
        Me.ssHRecogidaDetalle.Location = New System.Drawing.Point(0, 0)
        Me.ssHRecogidaDetalle.Name = "ssHRecogidaDetalle"
        Me.ssHRecogidaDetalle.Size = New System.Drawing.Size(240, 25)
        Me.ssHRecogidaDetalle.TabIndex = 5
        '
        'senseListCtrl
        '
        Me.senseListCtrl.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.senseListCtrl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.senseListCtrl.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.senseListCtrl.ForeColor = System.Drawing.Color.Black
        Me.senseListCtrl.IsMenuScrollType = False
        Me.senseListCtrl.IsSecondaryScrollType = False
        Me.senseListCtrl.Location = New System.Drawing.Point(0, 25)
        Me.senseListCtrl.MinimumMovement = 15
        Me.senseListCtrl.Name = "senseListCtrl"
        Me.senseListCtrl.ShowScrollIndicator = True
        Me.senseListCtrl.Size = New System.Drawing.Size(240, 243)
        Me.senseListCtrl.Springback = 0.35!
        Me.senseListCtrl.TabIndex = 6
        Me.senseListCtrl.ThreadSleep = 100
        Me.senseListCtrl.TopIndex = 0
        Me.senseListCtrl.Velocity = 0.9!
        '
        'lblSimogan
        '
        Me.lblSimogan.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.lblSimogan.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblSimogan.ForeColor = System.Drawing.Color.Black
        Me.lblSimogan.Location = New System.Drawing.Point(77, 56)
        Me.lblSimogan.Name = "lblSimogan"
        Me.lblSimogan.Size = New System.Drawing.Size(156, 20)
        '
        'lblIncidencias
        '
        Me.lblIncidencias.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.lblIncidencias.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblIncidencias.ForeColor = System.Drawing.Color.Black
        Me.lblIncidencias.Location = New System.Drawing.Point(7, 180)
        Me.lblIncidencias.Name = "lblIncidencias"
        Me.lblIncidencias.Size = New System.Drawing.Size(85, 20)
        Me.lblIncidencias.Text = "Incidencias:"
        '
        'cbIncidencias
        '
        Me.cbIncidencias.Location = New System.Drawing.Point(95, 172)
        Me.cbIncidencias.MaxDropdowns = 4
        Me.cbIncidencias.Name = "cbIncidencias"
        Me.cbIncidencias.Size = New System.Drawing.Size(138, 28)
        Me.cbIncidencias.TabIndex = 8
        '
        'chkMuestra
        '
        Me.chkMuestra.Location = New System.Drawing.Point(98, 208)
        Me.chkMuestra.Name = "chkMuestra"
        Me.chkMuestra.Size = New System.Drawing.Size(23, 20)
        Me.chkMuestra.TabIndex = 9
        '
        'lblMuestra
        '
        Me.lblMuestra.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.lblMuestra.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblMuestra.ForeColor = System.Drawing.Color.Black
        Me.lblMuestra.Location = New System.Drawing.Point(7, 208)
        Me.lblMuestra.Name = "lblMuestra"
        Me.lblMuestra.Size = New System.Drawing.Size(92, 20)
        Me.lblMuestra.Text = "Muestra-Cod.:"
        '
        'lblTemperatura
        '
        Me.lblTemperatura.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.lblTemperatura.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblTemperatura.ForeColor = System.Drawing.Color.Black
        Me.lblTemperatura.Location = New System.Drawing.Point(123, 92)
        Me.lblTemperatura.Name = "lblTemperatura"
        Me.lblTemperatura.Size = New System.Drawing.Size(42, 20)
        Me.lblTemperatura.Text = "T(ºC):"
        '
        'txtTemperatura
        '
        Me.txtTemperatura.AcceptsReturn = False
        Me.txtTemperatura.AcceptsTab = False
        Me.txtTemperatura.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.txtTemperatura.HideSelection = True
        Me.txtTemperatura.Location = New System.Drawing.Point(167, 86)
        Me.txtTemperatura.MaxLength = 32767
        Me.txtTemperatura.Multiline = False
        Me.txtTemperatura.Name = "txtTemperatura"
        Me.txtTemperatura.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtTemperatura.ReadOnly = False
        Me.txtTemperatura.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.txtTemperatura.Size = New System.Drawing.Size(66, 26)
        Me.txtTemperatura.TabIndex = 3
        Me.txtTemperatura.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtTemperatura.WordWrap = False
        '
        'lblDeposito
        '
        Me.lblDeposito.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.lblDeposito.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblDeposito.ForeColor = System.Drawing.Color.Black
        Me.lblDeposito.Location = New System.Drawing.Point(7, 56)
        Me.lblDeposito.Name = "lblDeposito"
        Me.lblDeposito.Size = New System.Drawing.Size(72, 20)
        Me.lblDeposito.Text = "Simogan:"
        '
        'lbl4
        '
        Me.lbl4.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lbl4.ForeColor = System.Drawing.Color.Black
        Me.lbl4.Location = New System.Drawing.Point(188, 123)
        Me.lbl4.Name = "lbl4"
        Me.lbl4.Size = New System.Drawing.Size(22, 20)
        Me.lbl4.Text = "4"
        Me.lbl4.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lbl3
        '
        Me.lbl3.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lbl3.ForeColor = System.Drawing.Color.Black
        Me.lbl3.Location = New System.Drawing.Point(157, 123)
        Me.lbl3.Name = "lbl3"
        Me.lbl3.Size = New System.Drawing.Size(22, 20)
        Me.lbl3.Text = "3"
        Me.lbl3.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lbl2
        '
        Me.lbl2.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lbl2.ForeColor = System.Drawing.Color.Black
        Me.lbl2.Location = New System.Drawing.Point(126, 123)
        Me.lbl2.Name = "lbl2"
        Me.lbl2.Size = New System.Drawing.Size(22, 20)
        Me.lbl2.Text = "2"
        Me.lbl2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lbl1
        '
        Me.lbl1.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lbl1.ForeColor = System.Drawing.Color.Black
        Me.lbl1.Location = New System.Drawing.Point(97, 123)
        Me.lbl1.Name = "lbl1"
        Me.lbl1.Size = New System.Drawing.Size(22, 20)
        Me.lbl1.Text = "1"
        Me.lbl1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'chkDeposito4
        '
        Me.chkDeposito4.Location = New System.Drawing.Point(187, 145)
        Me.chkDeposito4.Name = "chkDeposito4"
        Me.chkDeposito4.Size = New System.Drawing.Size(23, 20)
        Me.chkDeposito4.TabIndex = 7
        '
        'chkDeposito3
        '
        Me.chkDeposito3.Location = New System.Drawing.Point(156, 145)
        Me.chkDeposito3.Name = "chkDeposito3"
        Me.chkDeposito3.Size = New System.Drawing.Size(23, 20)
        Me.chkDeposito3.TabIndex = 6
        '
        'chkDeposito2
        '
        Me.chkDeposito2.Location = New System.Drawing.Point(125, 145)
        Me.chkDeposito2.Name = "chkDeposito2"
        Me.chkDeposito2.Size = New System.Drawing.Size(23, 20)
        Me.chkDeposito2.TabIndex = 5
        '
        'chkDeposito1
        '
        Me.chkDeposito1.Location = New System.Drawing.Point(96, 145)
        Me.chkDeposito1.Name = "chkDeposito1"
        Me.chkDeposito1.Size = New System.Drawing.Size(23, 20)
        Me.chkDeposito1.TabIndex = 4
        '
        'lblDepositos
        '
        Me.lblDepositos.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.lblDepositos.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblDepositos.ForeColor = System.Drawing.Color.Black
        Me.lblDepositos.Location = New System.Drawing.Point(7, 145)
        Me.lblDepositos.Name = "lblDepositos"
        Me.lblDepositos.Size = New System.Drawing.Size(76, 20)
        Me.lblDepositos.Text = "Depositos:"
        '
        'txtLitros
        '
        Me.txtLitros.AcceptsReturn = False
        Me.txtLitros.AcceptsTab = False
        Me.txtLitros.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.txtLitros.HideSelection = True
        Me.txtLitros.Location = New System.Drawing.Point(55, 86)
        Me.txtLitros.MaxLength = 32767
        Me.txtLitros.Multiline = False
        Me.txtLitros.Name = "txtLitros"
        Me.txtLitros.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtLitros.ReadOnly = False
        Me.txtLitros.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.txtLitros.Size = New System.Drawing.Size(64, 26)
        Me.txtLitros.TabIndex = 2
        Me.txtLitros.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtLitros.WordWrap = False
        '
        'lblLitros
        '
        Me.lblLitros.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.lblLitros.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblLitros.ForeColor = System.Drawing.Color.Black
        Me.lblLitros.Location = New System.Drawing.Point(7, 92)
        Me.lblLitros.Name = "lblLitros"
        Me.lblLitros.Size = New System.Drawing.Size(48, 20)
        Me.lblLitros.Text = "Litros:"
        '
        'btnImprimir
        '
        Me.btnImprimir.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnImprimir.Location = New System.Drawing.Point(97, 236)
        Me.btnImprimir.Name = "btnImprimir"
        Me.btnImprimir.Size = New System.Drawing.Size(136, 28)
        Me.btnImprimir.TabIndex = 11
        Me.btnImprimir.Text = "Guardar e Imprimir"
        '
        'btnGuardar
        '
        Me.btnGuardar.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnGuardar.Location = New System.Drawing.Point(7, 236)
        Me.btnGuardar.Name = "btnGuardar"
        Me.btnGuardar.Size = New System.Drawing.Size(72, 28)
        Me.btnGuardar.TabIndex = 10
        Me.btnGuardar.Text = "Guardar"
        '
        'cbSimogan
        '
        Me.cbSimogan.Location = New System.Drawing.Point(72, 48)
        Me.cbSimogan.MaxDropdowns = 4
        Me.cbSimogan.Name = "cbSimogan"
        Me.cbSimogan.Size = New System.Drawing.Size(161, 28)
        Me.cbSimogan.TabIndex = 1
        '
        'txtCodMuestra
        '
        Me.txtCodMuestra.AcceptsReturn = False
        Me.txtCodMuestra.AcceptsTab = False
        Me.txtCodMuestra.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.txtCodMuestra.HideSelection = True
        Me.txtCodMuestra.Location = New System.Drawing.Point(123, 204)
        Me.txtCodMuestra.MaxLength = 32767
        Me.txtCodMuestra.Multiline = False
        Me.txtCodMuestra.Name = "txtCodMuestra"
        Me.txtCodMuestra.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtCodMuestra.ReadOnly = False
        Me.txtCodMuestra.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.txtCodMuestra.Size = New System.Drawing.Size(110, 26)
        Me.txtCodMuestra.TabIndex = 19
        Me.txtCodMuestra.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtCodMuestra.WordWrap = False
        '
        'lblCodMuestra
        '
        Me.lblCodMuestra.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.lblCodMuestra.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblCodMuestra.ForeColor = System.Drawing.Color.Black
        Me.lblCodMuestra.Location = New System.Drawing.Point(7, 72)
        Me.lblCodMuestra.Name = "lblCodMuestra"
        Me.lblCodMuestra.Size = New System.Drawing.Size(110, 20)
        Me.lblCodMuestra.Text = "Cod. muestra:"
        '
        'frmRecogidaDetalle
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.lblCodMuestra)
        Me.Controls.Add(Me.txtCodMuestra)
        Me.Controls.Add(Me.lblSimogan)
        Me.Controls.Add(Me.lblIncidencias)
        Me.Controls.Add(Me.cbIncidencias)
        Me.Controls.Add(Me.chkMuestra)
        Me.Controls.Add(Me.lblMuestra)
        Me.Controls.Add(Me.lblTemperatura)
        Me.Controls.Add(Me.txtTemperatura)
        Me.Controls.Add(Me.lblDeposito)
        Me.Controls.Add(Me.lbl4)
        Me.Controls.Add(Me.lbl3)
        Me.Controls.Add(Me.lbl2)
        Me.Controls.Add(Me.lbl1)
        Me.Controls.Add(Me.chkDeposito4)
        Me.Controls.Add(Me.chkDeposito3)
        Me.Controls.Add(Me.chkDeposito2)
        Me.Controls.Add(Me.chkDeposito1)
        Me.Controls.Add(Me.lblDepositos)
        Me.Controls.Add(Me.txtLitros)
        Me.Controls.Add(Me.lblLitros)
        Me.Controls.Add(Me.btnImprimir)
        Me.Controls.Add(Me.btnGuardar)
        Me.Controls.Add(Me.cbSimogan)
        Me.Controls.Add(Me.senseListCtrl)
        Me.Controls.Add(Me.ssHRecogidaDetalle)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmRecogidaDetalle"
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents ssHRecogidaDetalle As BribeRia.SenseSDK.SenseHeaderControl
    Private WithEvents senseListCtrl As BribeRia.SenseSDK.SenseListControl
    Friend WithEvents mnMenu As System.Windows.Forms.MenuItem
    Friend WithEvents mnRecargar As System.Windows.Forms.MenuItem
    Friend WithEvents mnTrasvase As System.Windows.Forms.MenuItem
    Friend WithEvents mnActualizar As System.Windows.Forms.MenuItem
    Friend WithEvents mnCerrarSesion As System.Windows.Forms.MenuItem
    Friend WithEvents mnSalir As System.Windows.Forms.MenuItem
    Friend WithEvents btnVolver As System.Windows.Forms.MenuItem
    Friend WithEvents mnImprimir As System.Windows.Forms.MenuItem
    Friend WithEvents lblSimogan As System.Windows.Forms.Label
    Friend WithEvents lblIncidencias As System.Windows.Forms.Label
    Friend WithEvents lblMuestra As System.Windows.Forms.Label
    Friend WithEvents lblTemperatura As System.Windows.Forms.Label
    Friend WithEvents lblDeposito As System.Windows.Forms.Label
    Friend WithEvents lbl4 As System.Windows.Forms.Label
    Friend WithEvents lbl3 As System.Windows.Forms.Label
    Friend WithEvents lbl2 As System.Windows.Forms.Label
    Friend WithEvents lbl1 As System.Windows.Forms.Label
    Friend WithEvents lblDepositos As System.Windows.Forms.Label
    Friend WithEvents lblLitros As System.Windows.Forms.Label
    Public WithEvents cbIncidencias As BribeRia.SenseSDK.SenseComboControl
    Public WithEvents chkMuestra As System.Windows.Forms.CheckBox
    Public WithEvents txtTemperatura As BribeRia.SenseSDK.SenseTextboxControl
    Public WithEvents chkDeposito4 As System.Windows.Forms.CheckBox
    Public WithEvents chkDeposito3 As System.Windows.Forms.CheckBox
    Public WithEvents chkDeposito2 As System.Windows.Forms.CheckBox
    Public WithEvents chkDeposito1 As System.Windows.Forms.CheckBox
    Public WithEvents txtLitros As BribeRia.SenseSDK.SenseTextboxControl
    Public WithEvents btnImprimir As BribeRia.SenseSDK.SenseButtonControl
    Public WithEvents btnGuardar As BribeRia.SenseSDK.SenseButtonControl
    Public WithEvents cbSimogan As BribeRia.SenseSDK.SenseComboControl
    Friend WithEvents mnCerrarRecogida As System.Windows.Forms.MenuItem
    Public WithEvents txtCodMuestra As BribeRia.SenseSDK.SenseTextboxControl
    Friend WithEvents lblCodMuestra As System.Windows.Forms.Label
End Class
