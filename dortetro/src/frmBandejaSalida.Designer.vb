<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBandejaSalida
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBandejaSalida))
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.mnMenu = New System.Windows.Forms.MenuItem
        Me.mnBorrarDatos = New System.Windows.Forms.MenuItem
        Me.mnReinicioEnvios = New System.Windows.Forms.MenuItem
        Me.mnCerrar = New System.Windows.Forms.MenuItem
        Me.senseHeaderCtrl = New BribeRia.SenseSDK.SenseHeaderControl
        Me.senseListCtrl = New BribeRia.SenseSDK.SenseListControl
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.mnMenu)
        Me.mainMenu1.MenuItems.Add(Me.mnCerrar)
        '
        'mnMenu
        '
        Me.mnMenu.MenuItems.Add(Me.mnBorrarDatos)
        Me.mnMenu.MenuItems.Add(Me.mnReinicioEnvios)
        Me.mnMenu.Text = "Menu"
        '
        'mnBorrarDatos
        '
        Me.mnBorrarDatos.Text = "Borrar Datos"
        '
        'mnReinicioEnvios
        '
        Me.mnReinicioEnvios.Text = "Reiniciar Envio de Datos"
        '
        'mnCerrar
        '
        Me.mnCerrar.Text = "<< Volver"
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
        Me.senseHeaderCtrl.TabIndex = 5
        Me.senseHeaderCtrl.Text = "Envios de datos"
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
        'frmBandejaSalida
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.senseListCtrl)
        Me.Controls.Add(Me.senseHeaderCtrl)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmBandejaSalida"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents mnMenu As System.Windows.Forms.MenuItem
    Private WithEvents senseHeaderCtrl As BribeRia.SenseSDK.SenseHeaderControl
    Private WithEvents senseListCtrl As BribeRia.SenseSDK.SenseListControl
    Friend WithEvents mnCerrar As System.Windows.Forms.MenuItem
    Friend WithEvents mnBorrarDatos As System.Windows.Forms.MenuItem
    Friend WithEvents mnReinicioEnvios As System.Windows.Forms.MenuItem
End Class
