<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmIniciarRuta
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmIniciarRuta))
        Me.mainMenu1 = New System.Windows.Forms.MainMenu()
        Me.mnMenu = New System.Windows.Forms.MenuItem()
        Me.mnTrasvase = New System.Windows.Forms.MenuItem()
        Me.mnImprimir = New System.Windows.Forms.MenuItem()
        Me.mnCerrarRecogida = New System.Windows.Forms.MenuItem()
        Me.mnActualizar = New System.Windows.Forms.MenuItem()
        Me.mnCerrarSesion = New System.Windows.Forms.MenuItem()
        Me.mnSalir = New System.Windows.Forms.MenuItem()
        Me.btnVolver = New System.Windows.Forms.MenuItem()
        Me.lblNombre = New System.Windows.Forms.Label()
        Me.senseHeaderCtrl = New BribeRia.SenseSDK.SenseHeaderControl()
        Me.senseListCtrl = New BribeRia.SenseSDK.SenseListControl()
        Me.btnIniciarRuta = New BribeRia.SenseSDK.SenseButtonControl()
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.mnMenu)
        Me.mainMenu1.MenuItems.Add(Me.btnVolver)
        '
        'mnMenu
        '
        Me.mnMenu.MenuItems.Add(Me.mnTrasvase)
        Me.mnMenu.MenuItems.Add(Me.mnImprimir)
        Me.mnMenu.MenuItems.Add(Me.mnCerrarRecogida)
        Me.mnMenu.MenuItems.Add(Me.mnActualizar)
        Me.mnMenu.MenuItems.Add(Me.mnCerrarSesion)
        Me.mnMenu.MenuItems.Add(Me.mnSalir)
        Me.mnMenu.Text = "Menu"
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
        'lblNombre
        '
        Me.lblNombre.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblNombre.ForeColor = System.Drawing.Color.White
        Me.lblNombre.Location = New System.Drawing.Point(-3, 6)
        Me.lblNombre.Name = "lblNombre"
        Me.lblNombre.Size = New System.Drawing.Size(240, 20)
        '
        'senseHeaderCtrl
        '
        Me.senseHeaderCtrl.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.senseHeaderCtrl.Dock = System.Windows.Forms.DockStyle.Top
        Me.senseHeaderCtrl.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.senseHeaderCtrl.ForeColor = System.Drawing.Color.Black
        Me.senseHeaderCtrl.Location = New System.Drawing.Point(0, 0)
        Me.senseHeaderCtrl.Name = "senseHeaderCtrl"
        Me.senseHeaderCtrl.Size = New System.Drawing.Size(240, 25)
        Me.senseHeaderCtrl.TabIndex = 39
        Me.senseHeaderCtrl.Text = "Iniciar Ruta"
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
        Me.senseListCtrl.TabIndex = 43
        Me.senseListCtrl.ThreadSleep = 100
        Me.senseListCtrl.TopIndex = 0
        Me.senseListCtrl.Velocity = 0.9!
        '
        'btnIniciarRuta
        '
        Me.btnIniciarRuta.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btnIniciarRuta.Location = New System.Drawing.Point(80, 131)
        Me.btnIniciarRuta.Name = "btnIniciarRuta"
        Me.btnIniciarRuta.Size = New System.Drawing.Size(72, 28)
        Me.btnIniciarRuta.TabIndex = 47
        Me.btnIniciarRuta.Text = "Iniciar"
        '
        'frmIniciarRuta
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.btnIniciarRuta)
        Me.Controls.Add(Me.senseListCtrl)
        Me.Controls.Add(Me.senseHeaderCtrl)
        Me.Controls.Add(Me.lblNombre)
        Me.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmIniciarRuta"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblNombre As System.Windows.Forms.Label
    Friend WithEvents mnMenu As System.Windows.Forms.MenuItem
    Friend WithEvents mnTrasvase As System.Windows.Forms.MenuItem
    Friend WithEvents mnActualizar As System.Windows.Forms.MenuItem
    Friend WithEvents mnCerrarSesion As System.Windows.Forms.MenuItem
    Friend WithEvents mnSalir As System.Windows.Forms.MenuItem
    Private WithEvents senseHeaderCtrl As BribeRia.SenseSDK.SenseHeaderControl
    Private WithEvents senseListCtrl As BribeRia.SenseSDK.SenseListControl
    Private WithEvents btnIniciarRuta As BribeRia.SenseSDK.SenseButtonControl
    Friend WithEvents mnImprimir As System.Windows.Forms.MenuItem
    Friend WithEvents btnVolver As System.Windows.Forms.MenuItem
    Friend WithEvents mnCerrarRecogida As System.Windows.Forms.MenuItem
End Class
