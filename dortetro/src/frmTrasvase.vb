Imports BribeRia.SenseSDK
Imports BribeRia.SenseSDK.DrawingCE.SenseAPIs
Imports System.Text.RegularExpressions

''' <summary>
''' Transfer, link or unload of milk (tipo 0, 1 or 2) from the truck's tanks to a destination tank.
''' Single instance through GetInstance; saved through funciones.guardar_trasvase.
''' </summary>
Public Class frmTrasvase
    ''' <summary>
    ''' Holds the one shared form. A disposed instance counts as missing, so a new form is created
    ''' on the next GetInstance.
    ''' </summary>
    Private Shared _ObjSingleton As frmTrasvase = Nothing
    ''' <summary>
    ''' Created lazily inside GetInstance and set back to Nothing after each creation. KillInstance
    ''' also drops it, so a fresh Mutex is built every time a form has to be created.
    ''' </summary>
    Private Shared _Mutex As System.Threading.Mutex = Nothing

    Public Event FormularioSingletonCerradoPorElUsuario(ByVal sender As Object, ByVal ev As EventArgs)

    ''' <summary>
    ''' True when no form was ever created, or when the last one was disposed (closed, or killed
    ''' through KillInstance). Callers such as the tests use it to check that the screen is gone.
    ''' </summary>
    Public Shared ReadOnly Property IsNothing() As Boolean
        Get
            Return _ObjSingleton Is Nothing OrElse _ObjSingleton.IsDisposed
        End Get
    End Property

    ''' <summary>
    ''' Creates the form only when IsNothing holds, checking again once the mutex is held. Either
    ''' way the instance is brought to front before it is returned, so opening the screen from a
    ''' menu also raises an existing hidden form.
    ''' </summary>
    Public Shared ReadOnly Property GetInstance() As frmTrasvase
        Get
            If IsNothing Then
                If _Mutex Is Nothing Then _Mutex = New System.Threading.Mutex
                _Mutex.WaitOne()
                If IsNothing Then _ObjSingleton = New frmTrasvase
                _Mutex.ReleaseMutex()
                _Mutex = Nothing
            End If
            _ObjSingleton.BringToFront()
            Return _ObjSingleton
        End Get
    End Property

    ''' <summary>
    ''' Disposes and forgets the form. A later GetInstance then builds a new one, which runs Load
    ''' and so cargar_trasvase again.
    ''' </summary>
    Public Shared Sub KillInstance()
        _Mutex = Nothing
        If Not _ObjSingleton Is Nothing Then
            _ObjSingleton.Dispose()
            _ObjSingleton = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Load runs only the first time a form instance is shown. Save and Volver hide the form rather
    ''' than close it, so a reopened form keeps its last entries unless cargar_trasvase is called
    ''' again.
    ''' </summary>
    Private Sub frmTrasvase_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        formTrasvaseCargado = True
        cargar_trasvase()
    End Sub

    ''' <summary>
    ''' Public reset of the screen: empty fields, no tank ticked, type list rebuilt and set to
    ''' Trasvase, and the list cleared down to a single header divider.
    ''' </summary>
    Public Sub cargar_trasvase()
        txtCisterna.Text = ""
        txtLitros.Text = ""
        chkDeposito1.Checked = False
        chkDeposito2.Checked = False
        chkDeposito3.Checked = False
        chkDeposito4.Checked = False
        ' The list is cleared before re-adding, so repeated calls leave exactly three kinds, with
        ' values 0, 1 and 2. Those values become the tipo that is saved (index 1, Enlace, saves
        ' tipo 1).
        cbTipo.Items.Clear()
        cbTipo.Items.Add(New SenseComboControl.Item("Trasvase", 0))
        cbTipo.Items.Add(New SenseComboControl.Item("Enlace", 1))
        cbTipo.Items.Add(New SenseComboControl.Item("Descarga", 2))
        cbTipo.SelectedIndex = 0

        senseListCtrl.Clear()
        Dim f As New funciones
        ' The header is the driver's name, padding, and the truck plate in brackets. For example,
        ' with "JUAN PEREZ GOMEZ" (16 chars) and "1234ABC" (7), the count passed to poner_espacios
        ' is len_cabecera - (16 + 7 + 2) - 1, i.e. len_cabecera - 26.
        senseListCtrl.AddItem(New SensePanelDividerItem("Divider01", nombre_conductor & f.poner_espacios(0, len_cabecera - (nombre_conductor.Length + matricula_camion.Length + 2) - 1) & "[" & matricula_camion & "]"))
        f = Nothing
    End Sub

    Private Sub btnGuardar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGuardar.Click
        Dim titulo_guardar_error As String = "Dato no valido"
        ' The trimmed text is written back to the box, so the field shows exactly the value that
        ' is checked and saved.
        Dim litros As String = txtLitros.Text.Trim
        txtLitros.Text = litros
        If litros = String.Empty Then
            SenseMessageBox.Show("El dato de los litros está vacio, por favor corrijalo antes de guardar el trasvase.", titulo_guardar_error, SenseMessageBoxButtons.OK)
            txtLitros.Focus()
            Exit Sub
        End If
        ' Needs at least one digit, then optionally one dot or comma followed by one or two
        ' digits. "3000", "12,34" and "1250.5" pass; "30a", "12.345", ".5" and "12," fail. The
        ' text is saved as typed, keeping its dot or comma.
        If Not New Regex("^\d+([.,]{1}\d{1,2})?$").Match(litros).Success Then 'Sólo acepta números. Máximo 2 decimales
            SenseMessageBox.Show("El dato de los litros es incorrecto, por favor corrijalo antes de guardar el trasvase.", titulo_guardar_error, SenseMessageBoxButtons.OK)
            txtLitros.Focus()
            Exit Sub
        End If

        ' The tanks are joined in ascending order with commas, as frmRecogidaDetalle joins them.
        Dim depositos As String = String.Empty
        ' The array order fixes the tank numbers: box i gives number i + 1. Ticking tanks 1 and 3
        ' yields "1,3"; ticking none leaves the string empty and stops the save.
        Dim chkDepositos As CheckBox() = {chkDeposito1, chkDeposito2, chkDeposito3, chkDeposito4}
        For i As Integer = 0 To chkDepositos.Length - 1
            If chkDepositos(i).Checked Then depositos = depositos & IIf(depositos = "", "", ",") & (i + 1)
        Next
        If depositos = "" Then
            SenseMessageBox.Show("Es obligatorio seleccionar al menos un deposito.", titulo_guardar_error, SenseMessageBoxButtons.OK)
            chkDeposito1.Focus()
            Exit Sub
        End If

        ' Validation runs before this confirmation, so a bad entry never reaches the question.
        ' Cancel leaves the form open with its values.
        If SenseMessageBox.Show("¿Está seguro de guardar los datos?", "Información", SenseMessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.OK Then
            Dim a As New funciones
            ' The destination tank is trimmed, litres go as validated, and the kind comes from the
            ' selected item's value. Only a True result counts as saved; on False the form stays
            ' open for another try.
            If a.guardar_trasvase(depositos, txtCisterna.Text.Trim, litros, CInt(cbTipo.SelectedValue)) Then
                SenseMessageBox.Show("Los datos se han guardado correctamente.", "Información", SenseMessageBoxButtons.OK)
                ' Hidden, not closed, so the same instance with its filled fields is what
                ' GetInstance returns next time.
                Me.Hide()
            Else
                SenseMessageBox.Show("No se pudo guardar los datos.", "ERROR", SenseMessageBoxButtons.OK)
            End If
            a = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Leaves without saving. The entries stay on the hidden form.
    ''' </summary>
    Private Sub btnVolver_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnVolver.Click
        Me.Hide()
    End Sub
End Class
