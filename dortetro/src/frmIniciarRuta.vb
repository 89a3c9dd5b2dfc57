' Runs the route-start screen of a Windows CE app built on the Sense SDK, kept as one shared form
' instance that other forms reach through GetInstance. The list shows a header with the driver
' name and truck plate, followed by the route name. Confirming the start records a start time
' through funciones; on success the collection form opens and this one hides. The menu moves to
' the other singleton forms, queues outbox requests, and closes the route or the application.
' Flags in Variables (formXCargado) tell each handler whether a reused form must be reloaded
' explicitly.
Imports System.ComponentModel

Public Class frmIniciarRuta

    ''' <summary>
    ''' Shared instance. It is replaced only when IsNothing reports that it is missing or disposed.
    ''' </summary>
    Private Shared _ObjSingleton As frmIniciarRuta = Nothing
    ''' <summary>
    ''' Created lazily by GetInstance and set back to Nothing after each creation pass and in
    ''' KillInstance, so each pass starts with a fresh mutex.
    ''' </summary>
    Private Shared _Mutex As System.Threading.Mutex = Nothing

    ''' <summary>
    ''' Each of these fields holds the instance that another form's GetInstance returns. WithEvents
    ''' lets this class handle their events, but only the trasvase form's close event is handled
    ''' below.
    ''' </summary>
    Private WithEvents _ObjFormRutas As frmRutas
    Private WithEvents _ObjFormInicio As frmInicio
    Private WithEvents _ObjFormRecogidas As frmRecogidas
    Private WithEvents _ObjFormTrasvase As frmTrasvase
    Private WithEvents _ObjFormRecogidaDetalle As frmRecogidaDetalle

    ''' <summary>
    ''' Raised by none of the code in this class.
    ''' </summary>
    Public Event FormularioSingletonCerradoPorElUsuario(ByVal sender As Object, ByVal ev As EventArgs)

    ''' <summary>
    ''' A form that has been closed after Show is disposed, so a stale reference counts the same as
    ''' none and makes GetInstance build a new form.
    ''' </summary>
    Public Shared ReadOnly Property IsNothing() As Boolean
        Get
            Dim result As Boolean = False
            If _ObjSingleton Is Nothing OrElse _ObjSingleton.IsDisposed = True Then
                result = True
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' The instance is checked before and after waiting on the mutex, so a caller that waited does
    ''' not create a second form. Any exception in the creation block is discarded.
    ''' </summary>
    Public Shared ReadOnly Property GetInstance() As frmIniciarRuta
        Get
            Try
                If IsNothing Then
                    If _Mutex Is Nothing Then
                        _Mutex = New System.Threading.Mutex
                    End If
                    _Mutex.WaitOne()
                    If IsNothing Then
                        _ObjSingleton = New frmIniciarRuta
                    End If
                    ' The mutex is released before the reference is dropped, because the later
                    ' ReleaseMutex call needs the same object that WaitOne used.
                    _Mutex.ReleaseMutex()
                    If Not _Mutex Is Nothing Then
                        _Mutex = Nothing
                    End If
                End If
            Catch ex As Exception

            End Try
            ' This runs on every call, so a reused instance also comes back on top.
            _ObjSingleton.BringToFront()
            Return _ObjSingleton
        End Get
    End Property

    ''' <summary>
    ''' Drops the mutex reference, disposes the form, and clears the field so that the next
    ''' GetInstance builds a new instance. Any error is rethrown to the caller.
    ''' </summary>
    Public Shared Sub KillInstance()
        Try
            If Not _Mutex Is Nothing Then
                _Mutex = Nothing
            End If
            If Not _ObjSingleton Is Nothing Then
                If TypeOf _ObjSingleton Is IDisposable Then
                    _ObjSingleton.Dispose()
                End If
                _ObjSingleton = Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' When the user closes the trasvase form, the header list here is rebuilt.
    ''' </summary>
    Private Sub _ObjFormTrasvase_FormularioSingletonCerradoPorElUsuario(ByVal sender As Object, ByVal ev As System.EventArgs) Handles _ObjFormTrasvase.FormularioSingletonCerradoPorElUsuario
        cargar_InicioRutas()
    End Sub

    ''' <summary>
    ''' Load fires once per form instance. The flag marks that the instance has loaded, and later
    ''' reloads go through cargar_InicioRutas.
    ''' </summary>
    Private Sub frmIniciarRuta_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Variables.formIniciarRutasCargado = True
        Me.cargar_InicioRutas()
    End Sub

    ''' <summary>
    ''' The list is cleared first, so repeated calls (from Load and from the trasvase close event)
    ''' do not stack duplicate dividers.
    ''' </summary>
    Public Sub cargar_InicioRutas()
        'Eliminamos el contenido del listbox.
        senseListCtrl.Clear()

        'Ponemos el nombre del conductor con la linea separadora.
        Dim strLineaNombre As String = String.Empty
        Dim nombreLenght As Integer = Variables.nombre_conductor.Length
        ' The extra 2 counts the brackets around the plate.
        Dim matriculaLenght As Integer = Variables.matricula_camion.Length + 2
        Dim espaciosNombre As Integer = nombreLenght + matriculaLenght
        Dim objFunciones As New dortetro.funciones
        ' The driver name is padded so that the bracketed plate sits at the right within
        ' len_cabecera characters. For example, a 10-character name and a 7-character plate give
        ' 10 + 9 = 19; with len_cabecera 30, poner_espacios receives 30 - 19 - 1 = 10.
        strLineaNombre = Variables.nombre_conductor + objFunciones.poner_espacios(0, len_cabecera - espaciosNombre - 1) + "[" + Variables.matricula_camion + "]"
        objFunciones = Nothing

        senseListCtrl.AddItem(New BribeRia.SenseSDK.SensePanelDividerItem("Divider01", strLineaNombre))

        'Ponemos el nombre de la ruta del día con la linea separadora
        senseListCtrl.AddItem(New BribeRia.SenseSDK.SensePanelDividerItem("Divider02", Variables.nombre_ruta))
    End Sub

    ''' <summary>
    ''' The user must confirm first. The start is stored with minute precision through
    ''' guardar_inicio_ruta, and only a True result moves on to the collection form.
    ''' </summary>
    Private Sub btnIniciarRuta_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIniciarRuta.Click
        If BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Esta apunto de iniciar la ruta " + Variables.nombre_ruta + ".¿Está usted seguro?", "Iniciar Ruta", BribeRia.SenseSDK.SenseMessageBoxButtons.OKCancel) = DialogResult.OK Then
            'Ponemos el cursor a modo de espera.
            Cursor.Current = Cursors.WaitCursor

            Dim resultadoEnviado As Boolean = False
            Dim t_inicio As String
            t_inicio = Date.Now.ToString("dd/MM/yyyy HH:mm")
            Dim objFunciones As New dortetro.funciones
            resultadoEnviado = objFunciones.guardar_inicio_ruta(Variables.codigo_ruta, Variables.id_conductor, t_inicio)
            objFunciones = Nothing

            If resultadoEnviado Then
                ' The cursor is reset before each dialog, so the wait cursor does not stay visible
                ' while the message box waits for input.
                Cursor.Current = Cursors.Default
                BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("La ruta " + Variables.nombre_ruta + " se ha iniciado correctamente.", "Información", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)

                'Llamamos a la ruta Recogidas.
                _ObjFormRecogidas = frmRecogidas.GetInstance
                ' A collection form that already loaded keeps its old instance and will not fire
                ' Load again, so its data is refreshed here before it is shown.
                If Variables.formRecogidasCargado Then
                    _ObjFormRecogidas.cargar_recogidas()
                End If
                _ObjFormRecogidas.Show()

                'Cerramos el form actual
                Me.Hide()
            Else
                ' On failure this form stays visible so the user can try again.
                Cursor.Current = Cursors.Default
                BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("La ruta " + Variables.nombre_ruta + " NO se ha iniciado correctamente.", "ERROR", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closing disposes the form; afterwards IsNothing is True and GetInstance creates a new
    ''' instance.
    ''' </summary>
    Private Sub frmIniciarRuta_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        senseListCtrl.Clear()
    End Sub

    Private Sub frmIniciarRuta_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        senseListCtrl = Nothing
    End Sub


#Region "MenuBar"

    ''' <summary>
    ''' The same reuse pattern applies here. The trasvase close event is handled above, where this
    ''' form's header is rebuilt.
    ''' </summary>
    Private Sub mnTrasvase_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnTrasvase.Click
        _ObjFormTrasvase = frmTrasvase.GetInstance
        If Variables.formTrasvaseCargado Then
            _ObjFormTrasvase.cargar_trasvase()
        End If
        _ObjFormTrasvase.Show()
    End Sub
    ''' <summary>
    ''' The handler has no body, so this menu item does nothing.
    ''' </summary>
    Private Sub mnImprimir_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnImprimir.Click

    End Sub
    ''' <summary>
    ''' A manual update request is queued only when bandeja_salida has no unsent row (enviado=0)
    ''' whose variables column contains actualizacion_manual. This keeps a single pending request at
    ''' a time.
    ''' </summary>
    Private Sub mnActualizar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnActualizar.Click
        Dim command As SqlServerCe.SqlCeCommand
        Dim connection As SqlServerCe.SqlCeConnection
        Dim dr As SqlServerCe.SqlCeDataReader = Nothing
        If BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("¿Desea forzar una actualización de datos?. Pulse OK y el proceso comenzará en cuanto sea posible.", "Actualizar Datos", BribeRia.SenseSDK.SenseMessageBoxButtons.OKCancel) = DialogResult.OK Then
            'Hacemos una consulta para ver si hay pendiente una sincronizcaión manual.
            connection = New SqlServerCe.SqlCeConnection(Variables.connectionString)
            Dim sql As String = "select * from bandeja_salida where enviado=0 and variables like '%actualizacion_manual%'"
            Try
                connection.Open()
                command = New SqlServerCe.SqlCeCommand(sql, connection)
                dr = command.ExecuteReader()
                command = Nothing

                ' Read returns False when the query matched no rows, meaning no manual update is
                ' still waiting.
                If Not dr.Read() Then

                    'De momento no hay sincronizacion pendiente así que preparamos la sincronización.
                    Dim strVariables As String = "?accion=actualizacion_manual&imei=" + Variables.imei + "&fecha_dispositivo=" + Date.Now.ToString("dd/MM/yyyy HH:mm:ss")

                    Dim objFunciones As New dortetro.funciones
                    objFunciones.guardar_bandeja_salida(strVariables)
                    objFunciones = Nothing

                Else
                    BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Ya hay una solicitud de actualización pendiente. Espere a que concluya la solicitud anterior.", "Actualizar Datos", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
                End If


                ' The reader and the connection are closed here on success and again in the Catch
                ' block. Errors are not reported to the user.
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then
                        dr.Close()
                    End If
                    dr = Nothing
                End If

                If Not connection Is Nothing Then
                    If connection.State <> ConnectionState.Closed Then
                        connection.Close()
                    End If
                    connection = Nothing
                End If

            Catch ex As Exception
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then
                        dr.Close()
                    End If
                    dr = Nothing
                End If

                If Not connection Is Nothing Then
                    If connection.State <> ConnectionState.Closed Then
                        connection.Close()
                    End If
                    connection = Nothing
                End If
            End Try
        End If
    End Sub
    ''' <summary>
    ''' The login form is always reloaded with cargar_inicio before it is shown, because the
    ''' singleton may already hold old data. This form is not hidden.
    ''' </summary>
    Private Sub mnCerrarSesion_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnCerrarSesion.Click

        If BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Está a punto de cerrar su sesión de trabajo.¿Está usted seguro?", "Cerrar Sesión", BribeRia.SenseSDK.SenseMessageBoxButtons.OKCancel) = DialogResult.OK Then

            _ObjFormInicio = frmInicio.GetInstance
            _ObjFormInicio.cargar_inicio()
            _ObjFormInicio.Show()

        End If
    End Sub
    Private Sub mnSalir_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnSalir.Click
        ' Nothing is shut down or queued unless the user confirms.
        If BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Está a punto de salir de la aplicación y de apagar el terminal.¿Está usted seguro?", "Cerrar Aplicación", BribeRia.SenseSDK.SenseMessageBoxButtons.OKCancel) = DialogResult.OK Then

            'Es necesario guardar el evento de cerrar la aplicación.
            Dim strVariables As String = "?accion=apagar_app&imei=" + Variables.imei + "&fecha_dispositivo=" + Date.Now.ToString("dd/MM/yyyy HH:mm:ss")

            Dim objFunciones As New dortetro.funciones
            objFunciones.guardar_bandeja_salida(strVariables)
            objFunciones = Nothing

            ' Any failure to start shutdown.exe is ignored, and the application still closes.
            Try
                Dim myProcess As New Process()
                Dim myProcessStartInfo As New ProcessStartInfo()
                myProcessStartInfo.FileName = "\windows\shutdown.exe"
                myProcessStartInfo.Arguments = ""
                myProcess.StartInfo = myProcessStartInfo
                myProcess.Start()
            Catch ex As Exception

            End Try


            'Cerramos todos los formularios manualmente, ya que con singleton no funciona bien el "Application.Exit()".
            If Variables.formRecogidasDetalleCargado Then
                _ObjFormRecogidaDetalle = frmRecogidaDetalle.GetInstance

                'Cerramos todos los controles del form recogidasDetalle.
                _ObjFormRecogidaDetalle.lbl1.Dispose()
                _ObjFormRecogidaDetalle.lbl2.Dispose()
                _ObjFormRecogidaDetalle.lbl3.Dispose()
                _ObjFormRecogidaDetalle.lbl4.Dispose()
                _ObjFormRecogidaDetalle.lblDeposito.Dispose()
                _ObjFormRecogidaDetalle.lblDepositos.Dispose()
                _ObjFormRecogidaDetalle.lblMuestra.Dispose()
                _ObjFormRecogidaDetalle.lblLitros.Dispose()
                _ObjFormRecogidaDetalle.lblSimogan.Dispose()
                _ObjFormRecogidaDetalle.lblIncidencias.Dispose()
                _ObjFormRecogidaDetalle.lblTemperatura.Dispose()
                _ObjFormRecogidaDetalle.lblCodMuestra.Dispose()
                _ObjFormRecogidaDetalle.btnGuardar.Dispose()
                _ObjFormRecogidaDetalle.btnImprimir.Dispose()
                _ObjFormRecogidaDetalle.cbSimogan.Dispose()
                _ObjFormRecogidaDetalle.cbIncidencias.Dispose()
                _ObjFormRecogidaDetalle.chkDeposito1.Dispose()
                _ObjFormRecogidaDetalle.chkDeposito2.Dispose()
                _ObjFormRecogidaDetalle.chkDeposito3.Dispose()
                _ObjFormRecogidaDetalle.chkDeposito4.Dispose()
                _ObjFormRecogidaDetalle.chkMuestra.Dispose()
                _ObjFormRecogidaDetalle.txtLitros.Dispose()
                _ObjFormRecogidaDetalle.txtTemperatura.Dispose()
                _ObjFormRecogidaDetalle.txtCodMuestra.Dispose()
            End If
            ' This form's own controls are disposed before Application.Exit.
            btnIniciarRuta.Dispose()
            senseListCtrl.Dispose()

            Application.Exit()
        End If
    End Sub
    ''' <summary>
    ''' The form is only hidden, so the same instance comes back from GetInstance with its list
    ''' intact.
    ''' </summary>
    Private Sub btnVolver_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnVolver.Click
        Me.Hide()
    End Sub

    Private Sub mnCerrarRecogida_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnCerrarRecogida.Click
        ' estado_ruta is compared as a string. Only "0" blocks the closing step; any other value,
        ' including an empty one, goes on to the confirmation.
        Select Case Variables.estado_ruta
            Case "0"
                'Si la ruta no tiene ninguna recogida mostramos un mensaje de advertencia.
                BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Antes de poder hacer el cierre de recogida tiene que haber hecho al menos una recogida.", "Información", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)

            Case Else
                If BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Esta apunto de hacer el cierre de recogida. ¿Está usted seguro?", "Cierre Recogida", BribeRia.SenseSDK.SenseMessageBoxButtons.OKCancel) = DialogResult.OK Then

                    'Ponemos el cursor a modo de espera.
                    Cursor.Current = Cursors.WaitCursor

                    Dim objFunciones As New dortetro.funciones
                    Dim resultadoEnviado As Boolean = False
                    Dim t_fin As String
                    t_fin = Date.Now.ToString("dd/MM/yyyy HH:mm")
                    ' The end time is stored with the same minute-precision format used for the
                    ' route start.
                    resultadoEnviado = objFunciones.guardar_fin_ruta(Variables.codigo_ruta, Variables.id_conductor, t_fin)
                    objFunciones = Nothing

                    If resultadoEnviado Then
                        Cursor.Current = Cursors.Default
                        BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("El cierre de recogida se ha hecho correctamente.", "Información", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)

                        'Llamamos al formulario de Rutas.
                        _ObjFormRutas = frmRutas.GetInstance
                        ' A routes form that already loaded is refreshed with cargaRutas before
                        ' being shown, because Load will not fire again on that instance.
                        If Variables.formRutasCargado Then
                            _ObjFormRutas.cargaRutas()
                        End If
                        _ObjFormRutas.Show()

                        'Cerramos el form actual
                        Me.Hide()
                    Else
                        Cursor.Current = Cursors.Default
                        BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("El cierre de recogida NO se ha realizado.", "ERROR", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
                    End If
                End If
        End Select
    End Sub

#End Region

End Class
