<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInformeRuta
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

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmInformeRuta))
        Me.mainMenu1 = New System.Windows.forms.MainMenu
        Me.mnVolver = New System.Windows.forms.MenuItem
        Me.mnImprimir = New System.Windows.forms.MenuItem
        Me.senseHeaderCtrl = New BribeRia.SenseSDK.SenseHeaderControl
        Me.senseListCtrl = New BribeRia.SenseSDK.SenseListControl
        Me.SuspendLayout()
        ' 
        ' mainMenu1
        ' 
        Me.mainMenu1.MenuItems.Add(Me.mnVolver)
        Me.mainMenu1.MenuItems.Add(Me.mnImprimir)
        ' 
        ' mnVolver
        ' 
        Me.mnVolver.Text = "<< Volver"
        ' 
        ' mnImprimir
        ' 
        Me.mnImprimir.Text = "Imprimir"
        ' 
        ' senseHeaderCtrl
        ' 
        Me.senseHeaderCtrl.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.senseHeaderCtrl.Dock = System.Windows.Forms.DockStyle.Top
        Me.senseHeaderCtrl.Font = New System.Drawing.Font("Arial", 14F, System.Drawing.FontStyle.Bold)
        Me.senseHeaderCtrl.ForeColor = System.Drawing.Color.Black
        Me.senseHeaderCtrl.Location = New System.Drawing.Point(0, 0)
        Me.senseHeaderCtrl.Name = "senseHeaderCtrl"
        Me.senseHeaderCtrl.Size = New System.Drawing.Size(240, 25)
        Me.senseHeaderCtrl.TabIndex = 5
        Me.senseHeaderCtrl.Text = "Informe Ruta Día"
        ' 
        ' senseListCtrl
        ' 
        Me.senseListCtrl.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.senseListCtrl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.senseListCtrl.Font = New System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold)
        Me.senseListCtrl.ForeColor = System.Drawing.Color.Black
        Me.senseListCtrl.IsMenuScrollType = False
        Me.senseListCtrl.IsSecondaryScrollType = False
        Me.senseListCtrl.Location = New System.Drawing.Point(0, 25)
        Me.senseListCtrl.MinimumMovement = 15
        Me.senseListCtrl.Name = "senseListCtrl"
        Me.senseListCtrl.ShowScrollIndicator = True
        Me.senseListCtrl.Size = New System.Drawing.Size(240, 243)
        Me.senseListCtrl.Springback = 0.35F
        Me.senseListCtrl.TabIndex = 6
        Me.senseListCtrl.ThreadSleep = 100
        Me.senseListCtrl.TopIndex = 0
        Me.senseListCtrl.Velocity = 0.9F
        ' 
        ' frmInformeRuta
        ' 
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96F, 96F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.senseListCtrl)
        Me.Controls.Add(Me.senseHeaderCtrl)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmInformeRuta"
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents senseHeaderCtrl As BribeRia.SenseSDK.SenseHeaderControl
    Private WithEvents senseListCtrl As BribeRia.SenseSDK.SenseListControl
    Friend WithEvents mnVolver As System.Windows.forms.MenuItem
    Friend WithEvents mnImprimir As System.Windows.forms.MenuItem
    Private mainMenu1 As System.Windows.forms.MainMenu
End Class
