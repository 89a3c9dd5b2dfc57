''' <summary>
''' Login screen for a mobile terminal. On load it queues a startup record, reads the stored
''' connection mode to pick the normal or backup service URL, and waits for a user name and
''' password. A login first looks for a cached session row matching the user and the MD5 hash of the
''' password. A hit goes to check_actualizacion; a miss goes online through iniciar_sesion and
''' enviarDatos, and cargar_datos writes the reply into local tables. Both paths end in
''' AccesoUInicio, which opens the routes form on OK or falls back to today's cached session.
''' Results pass through shared values such as id_conductor, imei, modo_app and serviceUrl, and
''' GetInstance hands out one shared form.
''' </summary>
Public Class frmInicio
    ''' <summary>
    ''' The single shared form. Nothing or a disposed form both make IsNothing true, so GetInstance
    ''' builds a new one in either case.
    ''' </summary>
    Private Shared _ObjSingleton As frmInicio = Nothing
    ''' <summary>
    ''' Created on demand inside GetInstance to serialize creation, then reset to Nothing after each
    ''' creation pass; KillInstance also clears it.
    ''' </summary>
    Private Shared _Mutex As System.Threading.Mutex = Nothing
    ''' <summary>
    ''' Trimmed user name from the last attempt. cargar_datos stores it and AccesoUInicio reads it,
    ''' with pass, for the same-day offline lookup.
    ''' </summary>
    Dim login As String = String.Empty
    ''' <summary>
    ''' Holds the trimmed password only until inicio_sesion replaces it with its lowercase hex MD5
    ''' digest, which is the form that is compared, sent to the server and stored in inicios_sesion.
    ''' </summary>
    Dim pass As String = String.Empty
    ''' <summary>
    ''' Routes form, taken from its own shared instance when a login succeeds and shown on top of
    ''' this screen.
    ''' </summary>
    Private WithEvents _ObjFormRutas As frmRutas
    ''' <summary>
    ''' Detail form, fetched only on exit so its controls can be disposed when it has been loaded.
    ''' </summary>
    Private WithEvents _ObjFormRecogidaDetalle As frmRecogidaDetalle

    Public Event FormularioSingletonCerradoPorElUsuario(ByVal sender As Object, ByVal ev As EventArgs)

    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Comprueba la Instancia del formulario Singleton
    ''' </summary>
    Public Shared ReadOnly Property IsNothing() As Boolean
        Get
            Dim vBolTemp As Boolean = False

            ' A disposed form counts as absent, so a closed login screen is rebuilt rather than
            ' reused.
            If _ObjSingleton Is Nothing OrElse _ObjSingleton.IsDisposed Then
                vBolTemp = True
            End If
            Return vBolTemp
        End Get
    End Property

    ''' <summary>
    ''' Devuelve la Instancia de Objeto Singleton
    ''' </summary>
    Public Shared ReadOnly Property GetInstance() As frmInicio
        Get
            ' Exceptions during creation are swallowed, so the code after the Try still runs on
            ' whatever _ObjSingleton holds at that point.
            Try
                If IsNothing Then

                    ' The mutex is made here when missing and dropped again after release, so
                    ' every creation pass starts with a fresh one.
                    If _Mutex Is Nothing Then
                        _Mutex = New System.Threading.Mutex
                    End If

                    ' Waits for ownership before the second IsNothing test below.
                    _Mutex.WaitOne()

                    ' Doble Chequeo, por si otra instancia de la clase 
                    ' hubiera grabado  el valor del Singleton, 
                    ' mientras esperabamos en WaitOne

                    If IsNothing Then
                        _ObjSingleton = New frmInicio
                    End If

                    ' Released before the reference is cleared; ReleaseMutex must come from the
                    ' same thread that called WaitOne, which holds here because both calls are in
                    ' this one getter.
                    _Mutex.ReleaseMutex()

                    If Not _Mutex Is Nothing Then
                        _Mutex = Nothing
                    End If
                End If
            Catch ex As Exception

            End Try
            ' Each access raises the form to the front, whether it was just built or already
            ' existed.
            _ObjSingleton.BringToFront()
            Return _ObjSingleton
        End Get
    End Property

    ''' <summary>
    ''' Mata la instancia del objeto Singleton.
    ''' </summary>
    Public Shared Sub KillInstance()
        Try
            If Not _Mutex Is Nothing Then
                _Mutex = Nothing
            End If

            ' Disposing the form and clearing the reference makes IsNothing true, so the next
            ' GetInstance builds a fresh form.
            If Not _ObjSingleton Is Nothing Then

                If TypeOf _ObjSingleton Is IDisposable Then

                    DirectCast(_ObjSingleton, IDisposable).Dispose()

                End If

                _ObjSingleton = Nothing
            End If
        Catch ex As Exception
            ' A failure while disposing reaches the caller, with the mutex reference already
            ' cleared by that point.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every load. It sets the report title, reads the device serial, queues the startup
    ''' message only on the first load of the process, and then lets cargar_inicio set up the
    ''' endpoint and login fields.
    ''' </summary>
    Private Sub frmInicio_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim cad_aux As String = String.Empty
        Dim test As Integer = 1

        ' test is fixed at 1, so the first title is always chosen; the second branch runs only if
        ' that constant is changed.
        Select Case test
            Case 1
                cad_titular_informe = "    TRANSPORTES EJEMPLO"
            Case 2
                cad_titular_informe = " SOCIEDAD AGRARIA MODELO"
        End Select

        'Obtener imei
        Dim getImei As imeiWindowsMobileDLL.DeviceInfo = New imeiWindowsMobileDLL.DeviceInfo()
        ' imei holds the device serial number. It goes into every request built in this class and
        ' into each cached session row, and it is part of the offline lookup key in AccesoUInicio.
        imei = getImei.SerialNumber
        ' formInicioCargado is set right after this check, so a form rebuilt through GetInstance
        ' loads again without queuing a second startup message.
        If formInicioCargado = False Then
            Dim objFunc As funciones
            ' The request goes into the outbox through guardar_bandeja_salida rather than being
            ' sent now. The device clock is written day-first with a 24-hour clock.
            cad_aux = "?accion=inicio_app" + "&imei=" + imei + "&fecha_dispositivo=" + DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
            objFunc = New funciones()
            objFunc.guardar_bandeja_salida(cad_aux)
            objFunc = Nothing
        End If
        formInicioCargado = True
        ' The service URL is resolved here, before any login can be attempted.
        cargar_inicio()
    End Sub

    ''' <summary>
    ''' Reads modo_back from modo_app to choose the service endpoint and header text, forces the
    ''' keyboard plane, and clears and enables the login fields. Any database failure falls back to
    ''' mode 0, the normal URL.
    ''' </summary>
    Public Sub cargar_inicio()

        Dim con As New SqlServerCe.SqlCeConnection(connectionString)
        Dim com As New SqlServerCe.SqlCeCommand With {.Connection = con}
        Dim drd As SqlServerCe.SqlCeDataReader
        Try
            If con IsNot Nothing Then
                If con.State <> ConnectionState.Open Then
                    con.Open()
                End If
            End If
            Dim sql As String = ""

            sql = "select modo_back from modo_app"
            com.CommandText = sql
            drd = com.ExecuteReader
            ' Only the first row is read. An empty table leaves modo_app at whatever value it
            ' already had.
            If (drd.Read) Then
                modo_app = CInt(drd("modo_back"))
            End If
            If drd IsNot Nothing Then
                If drd.IsClosed = False Then drd.Close()
                drd = Nothing
            End If
            If com IsNot Nothing Then com = Nothing
            If con IsNot Nothing Then
                If con.State <> ConnectionState.Closed Then con.Close()
                con = Nothing
            End If
        Catch ex As Exception
            ' A failure while reading the mode selects normal mode rather than keeping the
            ' previous value.
            modo_app = 0
            If drd IsNot Nothing Then
                If drd.IsClosed = False Then drd.Close()
                drd = Nothing
            End If
            If com IsNot Nothing Then com = Nothing
            If con IsNot Nothing Then
                If con.State <> ConnectionState.Closed Then con.Close()
                con = Nothing
            End If
        End Try


        ' The normal URL is the default. Only mode 1 switches to UrlBackUp and adds (B) to the
        ' header, so any other stored value behaves as normal.
        serviceUrl = Url
        senseHeaderCtrl.Text = "TRANSPORTES EJEMPLO"

        If modo_app = 1 Then
            serviceUrl = UrlBackUp
            senseHeaderCtrl.Text = "TRANSPORTES EJEMPLO (B)"
        End If

        ' Moves the keyboard to plane SP1 only when it is on another plane, so each login starts
        ' from the same input plane.
        If (tecladoNumericoIntermec.CN50KeyboardPlane.GetCurrentPlane() <> tecladoNumericoIntermec.CN50KeyboardPlane.KeyBoardPlanes.SP1) Then
            tecladoNumericoIntermec.CN50KeyboardPlane.KeyBoardPlane = tecladoNumericoIntermec.CN50KeyboardPlane.KeyBoardPlanes.SP1
        End If
        Cursor.Current = Cursors.Default

        txtLogin.Text = ""
        txtPass.Text = ""
        txtLogin.Enabled = True
        txtPass.Enabled = True
        btnEntrar.Enabled = True
        ' Focus goes to the user field so the driver can type at once.
        txtLogin.Focus()

    End Sub
    Private Sub btnEntrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEntrar.Click
        inicio_sesion()
    End Sub
    ''' <summary>
    ''' Enter in either text box or on the button starts the same login as a click; Keys.Enter is
    ''' 13, the carriage-return code returned by Asc.
    ''' </summary>
    Private Sub txtPass_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPass.KeyPress
        If (Asc(e.KeyChar) = Keys.Enter) Then
            inicio_sesion()
        End If
    End Sub
    Private Sub txtLogin_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtLogin.KeyPress
        If (Asc(e.KeyChar) = Keys.Enter) Then
            inicio_sesion()
        End If
    End Sub
    Private Sub btnEntrar_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnEntrar.KeyPress
        If (Asc(e.KeyChar) = Keys.Enter) Then
            inicio_sesion()
        End If
    End Sub
    ''' <summary>
    ''' Validates input, hashes the password and resets the semaphore table, then chooses between
    ''' the cached session and the web service. Inputs stay disabled for the whole attempt and are
    ''' re-enabled on each early exit and on a database error. Every path that gets past validation
    ''' and the database ends in AccesoUInicio.
    ''' </summary>
    Public Sub inicio_sesion()
        ' Disabling the inputs first keeps another Enter or tap from starting a second attempt
        ' while this one waits on the database or network.
        txtLogin.Enabled = False
        txtPass.Enabled = False
        btnEntrar.Enabled = False

        senseHeaderCtrl.Text = "TRANSPORTES EJEMPLO"
        If modo_app = 1 Then
            senseHeaderCtrl.Text = "TRANSPORTES EJEMPLO (B)"
        End If

        Cursor.Current = Cursors.WaitCursor
        ' Both values are trimmed, so input made only of spaces counts as empty and surrounding
        ' spaces never reach the hash.
        login = txtLogin.Text.Trim
        pass = txtPass.Text.Trim

        If login = "" Then
            Cursor.Current = Cursors.Default
            BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("El campo usuario es obligatorio y tiene que estar cubierto.", "Datos incorrectos", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
            txtLogin.Enabled = True
            txtPass.Enabled = True
            btnEntrar.Enabled = True
            txtLogin.Focus()
            Exit Sub
        End If
        If pass = "" Then
            Cursor.Current = Cursors.Default
            BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("El campo contraseña es obligatorio y tiene que estar cubierto.", "Datos incorrectos", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
            txtLogin.Enabled = True
            txtPass.Enabled = True
            btnEntrar.Enabled = True
            txtPass.Focus()
            Exit Sub
        End If
        ' Always true at this point, because both empty cases returned above.
        If login <> "" And pass <> "" Then
            Using md5Hash As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                ' From here on pass is the 32-character lowercase hex digest. It must stay in that
                ' form, because inicios_sesion stores it that way and the service receives it as
                ' clave.
                pass = GetMd5Hash(md5Hash, pass)
            End Using
            Dim fecha As String = DateTime.Now.ToString("dd/MM/yyyy")
            Dim sql As String = ""
            Dim con As New SqlServerCe.SqlCeConnection(connectionString)
            Dim com As New SqlServerCe.SqlCeCommand With {.Connection = con}
            Dim da As SqlServerCe.SqlCeDataAdapter
            Dim ds As New DataSet
            Dim dt As DataTable
            Try
                If con IsNot Nothing Then
                    If con.State <> ConnectionState.Open Then
                        con.Open()
                    End If
                End If

                ' Every semaphore row is reset to inactive with an empty date on each login
                ' attempt, before the credentials are checked.
                sql = "update semaforo set activo=0, fecha=''"
                com.CommandText = sql
                com.ExecuteNonQuery()


                ' All cached sessions are loaded and scanned in memory rather than filtered in
                ' SQL. The comparison is case-sensitive on both the login and the hex hash.
                sql = "select * from inicios_sesion"
                da = New SqlServerCe.SqlCeDataAdapter(sql, con)
                da.Fill(ds, "inicios_sesion")
                da = Nothing
                dt = ds.Tables("inicios_sesion")
                ds = Nothing
                If dt.Rows.Count > 0 Then
                    ' pos stays -1 when nothing matches. With duplicate rows the first match wins
                    ' because the loop exits at once.
                    Dim pos As Integer = -1
                    Dim a As Integer
                    For a = 0 To dt.Rows.Count - 1
                        If (login = dt.Rows(a)("login").ToString And pass = dt.Rows(a)("pass").ToString) Then
                            pos = a
                            Exit For
                        End If
                    Next
                    If pos <> -1 Then
                        ' A cached match fills the driver and truck values straight from the row
                        ' by column name, so the server is never asked to log in.
                        id_conductor = dt.Rows(pos)("id_conductor").ToString
                        codigo_conductor = dt.Rows(pos)("codigo_conductor").ToString
                        nombre_conductor = dt.Rows(pos)("nombre_conductor").ToString
                        dni_conductor = dt.Rows(pos)("dni_conductor").ToString
                        matricula_camion = dt.Rows(pos)("matricula_camion").ToString
                        remolque_camion = dt.Rows(pos)("remolque_camion").ToString
                        codigo_terminal_camion = dt.Rows(pos)("codigo_terminal_camion").ToString
                        login_conductor = dt.Rows(pos)("login").ToString
                        clave_conductor = dt.Rows(pos)("pass").ToString

                        ' Outbox rows already marked as sent are purged before moving on.
                        sql = "Delete From bandeja_salida where enviado<>0"
                        com.CommandText = sql
                        com.ExecuteNonQuery()

                        If com IsNot Nothing Then com = Nothing
                        If con IsNot Nothing Then
                            If con.State <> ConnectionState.Closed Then con.Close()
                            con = Nothing
                        End If

                        ' check_actualizacion only queues a request and reports OK, so a cached
                        ' user gets in even with no connection.
                        check_actualizacion(imei, login, pass)
                        Exit Sub
                    Else
                        If com IsNot Nothing Then com = Nothing
                        If con IsNot Nothing Then
                            If con.State <> ConnectionState.Closed Then con.Close()
                            con = Nothing
                        End If
                        ' No matching row means the credentials have to be checked online.
                        iniciar_sesion(imei, login, pass)
                        Exit Sub
                    End If
                Else
                    If com IsNot Nothing Then com = Nothing
                    If con IsNot Nothing Then
                        If con.State <> ConnectionState.Closed Then con.Close()
                        con = Nothing
                    End If

                    ' An empty cache also goes online.
                    iniciar_sesion(imei, login, pass)
                    Exit Sub
                End If
            Catch ex As Exception
                ' Releases references and closes the connection. The inputs are then re-enabled so
                ' the same screen can be used for a new attempt.
                If ds IsNot Nothing Then ds = Nothing
                If da IsNot Nothing Then da = Nothing
                If com IsNot Nothing Then com = Nothing
                If con IsNot Nothing Then
                    If con.State <> ConnectionState.Closed Then con.Close()
                    con = Nothing
                End If
                If com IsNot Nothing Then com = Nothing
                If con IsNot Nothing Then
                    If con.State <> ConnectionState.Closed Then con.Close()
                    con = Nothing
                End If
                ' The driver is told and can try again.
                Cursor.Current = Cursors.Default
                txtLogin.Enabled = True
                txtPass.Enabled = True
                btnEntrar.Enabled = True
                BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("En estos momentos no se puede acceder a la aplicación.", "Información", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
            End Try
        End If

    End Sub
    Public Sub iniciar_sesion(ByVal imei As String, ByVal login As String, ByVal pass As String)
        Dim sql As String
        Dim xmlString As String = String.Empty
        Dim xmlRespuesta As System.Xml.XmlDocument
        Dim cad As String
        Dim elementos_bandeja_salida As DataTable
        Dim actualizar As String = "0"

        'Hacemos la llamada al webservice
        cad = "?accion=login" + "&imei=" + imei + "&login=" + Uri.EscapeDataString(login) + "&clave=" + pass
        ' The login is URL-escaped. pass holds only hex digits at this point, so it reaches the
        ' query unchanged.
        xmlRespuesta = New System.Xml.XmlDocument
        Try
            xmlRespuesta = enviarDatos(cad)
            ' A missing respuesta node or any parsing failure becomes KO. A transport failure
            ' arrives from enviarDatos as a reply built on the device whose respuesta is ERROR
            ' ENVIO.
            xmlString = xmlRespuesta.SelectSingleNode("//datos/respuesta").InnerText
        Catch ex As Exception
            xmlString = "KO"
        End Try

        If xmlString = "OK" Then
            ' Credentials accepted by the server are recorded before any local tables are written.
            login_conductor = login
            clave_conductor = pass

            Try
                ' An absent or unreadable actualizar node means no forced refresh.
                actualizar = xmlRespuesta.SelectSingleNode("//datos/actualizar").InnerText
            Catch ex As Exception
                actualizar = "0"
            End Try

            ' A forced refresh runs only when the outbox has no unsent items apart from startup
            ' messages. With pending items nothing is refreshed, xmlString stays OK and the login
            ' still proceeds.
            If actualizar = "1" Then

                Dim con As New SqlServerCe.SqlCeConnection(connectionString)
                Dim da As SqlServerCe.SqlCeDataAdapter
                Dim ds As New DataSet
                Try
                    If con IsNot Nothing Then
                        If con.State <> ConnectionState.Open Then
                            con.Open()
                        End If
                    End If
                    ' Rows whose variables contain inicio_app are excluded, so startup messages
                    ' alone never block the refresh.
                    sql = "select * from bandeja_salida where enviado=0 and variables not like '%inicio_app%' order by id asc"
                    da = New SqlServerCe.SqlCeDataAdapter(sql, con)
                    da.Fill(ds, "elementos_bandeja_salida")
                    da = Nothing
                    elementos_bandeja_salida = ds.Tables("elementos_bandeja_salida")
                    ds = Nothing

                    If con IsNot Nothing Then
                        If con.State <> ConnectionState.Closed Then con.Close()
                        con = Nothing
                    End If


                    If elementos_bandeja_salida.Rows.Count = 0 Then
                        BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Es necesario una actualización de los datos de la aplicación. Al pulsar en OK se procedera a la actualización de los datos.", "Actualizar Datos", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
                        Cursor.Current = Cursors.WaitCursor
                        ' id_conductor is taken from the reply before actualizacion_datos runs.
                        id_conductor = xmlRespuesta.SelectSingleNode("//datos/conductor/id").InnerText

                        Dim grupo_rutas As String = String.Empty
                        Dim objFunc = New funciones()
                        ' grupo_rutas is passed empty here, while the other branch passes the list
                        ' of unknown route codes.
                        If objFunc.actualizacion_datos(grupo_rutas) Then
                            BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Los datos de la aplicación se han actualizado correctamente.", "Actualizar Datos", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
                        Else
                            BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("En estos momentos no se puede actualizar los datos de la aplicación.", "Actualizar Datos", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
                        End If
                        objFunc = Nothing
                        ' OK is set whatever actualizacion_datos returned, so the user reaches the
                        ' routes screen even after a failed refresh.
                        xmlString = "OK"
                    End If
                Catch ex As Exception
                    ' A database failure in this block leaves xmlString as OK, so the login still
                    ' continues.
                    If da IsNot Nothing Then da = Nothing
                    If ds IsNot Nothing Then ds = Nothing
                    If con IsNot Nothing Then
                        If con.State <> ConnectionState.Closed Then con.Close()
                        con = Nothing
                    End If
                End Try
            Else
                Try
                    ' cargar_datos returns OK, KO, or a comma-separated list of route codes not
                    ' found locally.
                    xmlString = cargar_datos(xmlRespuesta)
                Catch ex As Exception
                    xmlString = "KO"
                End Try
                ' OK and KO need nothing more here. Any other value is a route list, for example
                ' 12,34, which goes to actualizacion_datos before the result becomes OK.
                Select Case xmlString
                    Case "OK"
                    Case "KO"
                    Case Else
                        BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Es necesario una actualización de los datos de la aplicación. Al pulsar en OK se procedera a la actualización de los datos.", "Actualizar Datos", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
                        Cursor.Current = Cursors.WaitCursor
                        id_conductor = xmlRespuesta.SelectSingleNode("//datos/conductor/id").InnerText

                        Dim objFunc = New funciones()
                        If objFunc.actualizacion_datos(xmlString) Then
                            BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Los datos de la aplicación se han actualizado correctamente.", "Actualizar Datos", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
                        Else
                            BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("En estos momentos no se puede actualizar los datos de la aplicación.", "Actualizar Datos", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
                        End If
                        objFunc = Nothing
                        xmlString = "OK"
                End Select
            End If

            ' The base folder is the parent of the executable's folder. For an exe in \Program
            ' Files\App\bin it is \Program Files\App, and the sync tool is started from its
            ' gTimeSync subfolder.
            Dim strExeFolder As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)
            Dim i As Integer = strExeFolder.LastIndexOf(IO.Path.DirectorySeparatorChar)
            Dim strBaseFolder As String = strExeFolder.Substring(0, i)

            Dim myProcess As New System.Diagnostics.Process()
            Dim psi As New System.Diagnostics.ProcessStartInfo
            Try
                psi.FileName = strBaseFolder + "\gTimeSync\gTimeSync.exe"
                psi.Arguments = "-u"

                myProcess.StartInfo = psi
                ' Started with -u and not waited on. A missing or failing executable is swallowed,
                ' so the login carries on either way.
                myProcess.Start()

                Cursor.Current = Cursors.Default
            Catch ex As Exception
            End Try
            If psi IsNot Nothing Then psi = Nothing
            ' Dispose frees only this Process object's handle; the started program keeps running.
            myProcess.Dispose()
            If myProcess IsNot Nothing Then myProcess = Nothing

        Else
            ' The sync tool is also launched when the server rejects the login, but not when the
            ' request never reached the server.
            If xmlString <> "ERROR ENVIO" Then
                Dim strExeFolder As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)
                Dim i As Integer = strExeFolder.LastIndexOf(IO.Path.DirectorySeparatorChar)
                Dim strBaseFolder As String = strExeFolder.Substring(0, i)

                Dim myProcess As New System.Diagnostics.Process()
                Dim psi As New System.Diagnostics.ProcessStartInfo
                Try
                    psi.FileName = strBaseFolder + "\gTimeSync\gTimeSync.exe"
                    psi.Arguments = "-u"

                    myProcess.StartInfo = psi
                    myProcess.Start()

                    Cursor.Current = Cursors.Default
                Catch ex As Exception
                End Try
                If psi IsNot Nothing Then psi = Nothing
                myProcess.Dispose()
                If myProcess IsNot Nothing Then myProcess = Nothing
            End If


            Try
                ' The server's mensaje becomes the result, so AccesoUInicio shows that text. For
                ' ERROR ENVIO it is the no-connection text built by enviarDatos, and a missing
                ' node gives KO.
                xmlString = xmlRespuesta.SelectSingleNode("//datos/mensaje").InnerText
            Catch ex As Exception
                xmlString = "KO"
            End Try
        End If
        xmlRespuesta = Nothing
        ' Every outcome, success or not, is settled by AccesoUInicio.
        AccesoUInicio(xmlString)
    End Sub
    ''' <summary>
    ''' Used after a cached login. It queues a check_actualizacion request in the outbox instead of
    ''' calling the service, starts the sync tool, and reports OK so AccesoUInicio opens the routes
    ''' form at once.
    ''' </summary>
    Public Sub check_actualizacion(ByVal imei As String, ByVal login As String, ByVal pass As String)
        Dim xmlString As String = String.Empty
        Dim cad As String
        cad = "?accion=check_actualizacion&imei=" + imei + "&login=" + Uri.EscapeDataString(login) + "&clave=" + pass + "&fecha_dispositivo=" + DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
        Dim objFunc As funciones
        objFunc = New funciones()
        objFunc.guardar_bandeja_salida(cad)
        objFunc = Nothing


        ' Same parent-folder rule as in iniciar_sesion: the tool is looked for one level above the
        ' executable's folder.
        Dim strExeFolder As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)
        Dim i As Integer = strExeFolder.LastIndexOf(IO.Path.DirectorySeparatorChar)
        Dim strBaseFolder As String = strExeFolder.Substring(0, i)

        Dim myProcess As New System.Diagnostics.Process()
        Dim psi As New System.Diagnostics.ProcessStartInfo
        Try
            psi.FileName = strBaseFolder + "\gTimeSync\gTimeSync.exe"
            psi.Arguments = "-u"

            myProcess.StartInfo = psi
            myProcess.Start()

            Cursor.Current = Cursors.Default
        Catch ex As Exception
        End Try
        If psi IsNot Nothing Then psi = Nothing
        myProcess.Dispose()
        If myProcess IsNot Nothing Then myProcess = Nothing


        xmlString = "OK"
        ' The result is always OK here, so the routes form opens however the queueing and the
        ' launch went.
        AccesoUInicio(xmlString)
    End Sub
    ''' <summary>
    ''' Performs a synchronous GET of serviceUrl plus the query, adds the send time and app version,
    ''' and parses the body as XML. Any failure, including a timeout, an HTTP error status or a
    ''' malformed body, yields a reply built on the device with respuesta ERROR ENVIO and a
    ''' no-connection mensaje, so callers always get both nodes.
    ''' </summary>
    Public Function enviarDatos(ByVal peticion As String) As Xml.XmlDocument
        Dim xmlResponse As New Xml.XmlDocument()
        ' With no resolver, no DTD or external entity referenced by the reply is fetched while it
        ' is parsed.
        xmlResponse.XmlResolver = Nothing
        Dim objStream As IO.Stream
        Dim objReader As IO.StreamReader
        Dim objRequest As System.Net.WebRequest
        Dim objResponse As System.Net.HttpWebResponse
        Dim strResult, url, xml As String
        Try
            ' peticion must already begin with ?, as every caller's string does, because the extra
            ' parameters are joined with &.
            url = serviceUrl + peticion + "&fecha_envio=" + DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + "&v=" + version_app
            objRequest = System.Net.WebRequest.Create(url)
            ' Proxy set to Nothing sends the request directly to the host.
            objRequest.Proxy = Nothing
            ' timeout_peticion is in seconds and WebRequest.Timeout takes milliseconds, so a value
            ' of 30 gives 30000.
            objRequest.Timeout = timeout_peticion * 1000 'Timeout de 90 segundos
            ' GetResponse throws WebException for error status codes, which sends them to the
            ' fallback reply below.
            objResponse = DirectCast(objRequest.GetResponse(), System.Net.HttpWebResponse)
            objStream = objResponse.GetResponseStream()
            objReader = New IO.StreamReader(objStream)
            strResult = objReader.ReadToEnd()
            xmlResponse.LoadXml(strResult)
            objReader.Close()
            objStream.Close()
            objResponse.Close()
        Catch ex As Exception
            ' An answer that can't be read leaves the response open; closing it frees its connection.
            If objResponse IsNot Nothing Then objResponse.Close()
            'hacemos el xml de manera manual
            xml = "<?xml version=""1.0"" encoding=""utf-8""?>" + _
                "<datos>" + _
                    "<respuesta>ERROR ENVIO</respuesta>" + _
                    "<mensaje>En estos momentos no tiene conexión a internet. Por favor, intente acceder a la aplicación más tarde.</mensaje>" + _
                "</datos>"
            xmlResponse.LoadXml(xml)
        End Try
        Return xmlResponse
    End Function

    ''' <summary>
    ''' Writes a successful login reply into the local database. Each route in the reply is already
    ''' linked to this driver, linked now because the route exists locally, or collected as unknown.
    ''' Only when no route is unknown are the driver, truck and buyer details read and the session
    ''' row rewritten; otherwise the unknown codes are returned so a data refresh can fetch them.
    ''' </summary>
    Public Function cargar_datos(ByVal xmlRespuesta As Xml.XmlDocument) As String

        Dim sql As String
        Dim con As New SqlServerCe.SqlCeConnection(connectionString)
        Dim com As New SqlServerCe.SqlCeCommand With {.Connection = con}
        Dim drd As SqlServerCe.SqlCeDataReader
        Dim xmlString As String = "KO"
        Dim inserta_rutas As String = String.Empty
        Dim sql_rutas As String = String.Empty
        Try
            If con IsNot Nothing Then
                If con.State <> ConnectionState.Open Then
                    con.Open()
                End If
            End If

            ' id_conductor is set before the loop because every route query filters or inserts by
            ' it.
            id_conductor = xmlRespuesta.SelectSingleNode("//datos/conductor/id").InnerText
            Dim elementos_rutas As System.Xml.XmlNodeList
            Dim i As Integer
            elementos_rutas = xmlRespuesta.SelectNodes("//datos/rutas/ruta")
            If elementos_rutas.Count > 0 Then
                For i = 0 To elementos_rutas.Count - 1
                    Try
                        ' XPath positions start at 1, hence i + 1. A ruta without codigo is
                        ' treated as code 0.
                        codigo_ruta = xmlRespuesta.SelectSingleNode("//datos/rutas/ruta[position()=" + (i + 1).ToString() + "]/codigo").InnerText
                    Catch ex As Exception
                        codigo_ruta = "0"
                    End Try

                    sql_rutas = "select codigo_ruta from rutas_x_conductor where codigo_ruta = @codigo_ruta and id_conductor = @id_conductor"

                    Try
                        com.CommandText = sql_rutas
                        ' The same command object runs every statement, so its parameters are
                        ' cleared before each new query.
                        com.Parameters.Clear()
                        com.Parameters.Add("@codigo_ruta", codigo_ruta)
                        com.Parameters.Add("@id_conductor", id_conductor)
                        drd = com.ExecuteReader
                        ' The reader is closed before the same command runs the next query.
                        If Not drd.Read Then
                            If drd IsNot Nothing Then
                                If drd.IsClosed = False Then drd.Close()
                            End If
                            sql_rutas = "select codigo from rutas where codigo = @codigo_ruta"
                            Try
                                com.CommandText = sql_rutas
                                com.Parameters.Clear()
                                com.Parameters.Add("@codigo_ruta", codigo_ruta)
                                drd = com.ExecuteReader
                                If Not drd.Read Then
                                    ' Unknown codes are joined with commas: routes 12 and 34
                                    ' missing locally give 12,34.
                                    If inserta_rutas <> "" Then inserta_rutas = inserta_rutas + ","
                                    inserta_rutas = inserta_rutas + codigo_ruta
                                Else
                                    ' Insert failures are ignored, so the route counts as handled
                                    ' whether or not the link row was written.
                                    sql_rutas = "insert into rutas_x_conductor (codigo_ruta, id_conductor) values (@codigo_ruta, @id_conductor)"
                                    Try
                                        com.CommandText = sql_rutas
                                        com.Parameters.Clear()
                                        com.Parameters.Add("@codigo_ruta", codigo_ruta)
                                        com.Parameters.Add("@id_conductor", id_conductor)
                                        com.ExecuteNonQuery()
                                    Catch ex As Exception
                                    End Try
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                        If drd IsNot Nothing Then
                            If drd.IsClosed = False Then drd.Close()
                        End If
                    Catch ex As Exception
                        ' An error on one route closes the reader and moves on to the next route,
                        ' and that code is not added to the unknown list.
                        If drd IsNot Nothing Then
                            If drd.IsClosed = False Then drd.Close()
                        End If
                    End Try
                Next
            End If

            ' Only a reply whose routes are all known locally is stored as a session.
            If inserta_rutas = "" Then
                codigo_conductor = xmlRespuesta.SelectSingleNode("//datos/conductor/codigo").InnerText
                nombre_conductor = xmlRespuesta.SelectSingleNode("//datos/conductor/nombre").InnerText
                dni_conductor = xmlRespuesta.SelectSingleNode("//datos/conductor/dni").InnerText
                matricula_camion = xmlRespuesta.SelectSingleNode("//datos/camion/matricula").InnerText
                remolque_camion = xmlRespuesta.SelectSingleNode("//datos/camion/remolque").InnerText
                codigo_terminal_camion = xmlRespuesta.SelectSingleNode("//datos/camion/codigo_terminal").InnerText

                Dim nombre_comprador As String = ""
                Dim direccion_comprador As String = ""
                Dim cp_comprador As String = ""
                Dim localidad_comprador As String = ""
                Dim provincia_comprador As String = ""
                Dim telefono_comprador As String = ""
                Dim cif_comprador As String = ""
                Dim registro_comprador As String = ""
                Dim producto_trasportado As String = ""


                ' A missing buyer node raises an exception here, which the outer Catch turns into
                ' KO before any session row is touched.
                nombre_comprador = xmlRespuesta.SelectSingleNode("//datos/comprador/nombre").InnerText
                direccion_comprador = xmlRespuesta.SelectSingleNode("//datos/comprador/direccion").InnerText
                cp_comprador = xmlRespuesta.SelectSingleNode("//datos/comprador/cp").InnerText
                localidad_comprador = xmlRespuesta.SelectSingleNode("//datos/comprador/localidad").InnerText
                provincia_comprador = xmlRespuesta.SelectSingleNode("//datos/comprador/provincia").InnerText
                telefono_comprador = xmlRespuesta.SelectSingleNode("//datos/comprador/telefono").InnerText
                cif_comprador = xmlRespuesta.SelectSingleNode("//datos/comprador/cif").InnerText
                registro_comprador = xmlRespuesta.SelectSingleNode("//datos/comprador/registro").InnerText
                producto_trasportado = xmlRespuesta.SelectSingleNode("//datos/producto_transportado").InnerText

                ' Removes this driver's earlier cached sessions, so the new row is the only one
                ' for that id.
                sql = "Delete From inicios_sesion where id_conductor=@id_conductor"
                Try
                    com.CommandText = sql
                    com.Parameters.Clear()
                    com.Parameters.Add("@id_conductor", id_conductor)
                    com.ExecuteNonQuery()
                Catch ex As Exception
                End Try

                sql = "Delete From bandeja_salida where enviado<>0"
                Try
                    com.CommandText = sql
                    com.Parameters.Clear()
                    com.ExecuteNonQuery()
                Catch ex As Exception
                End Try

                ' The date is stored day-first with no time. AccesoUInicio looks it up with the
                ' same format, so a saved session serves the offline fallback only on the day it
                ' was written.
                Dim fecha As String = DateTime.Now.ToString("dd/MM/yyyy")
                sql = "insert into inicios_sesion (fecha, login, pass, id_conductor, nombre_conductor, codigo_conductor, dni_conductor, matricula_camion, remolque_camion, nombre_comprador, direccion_comprador, cp_comprador, localidad_comprador, provincia_comprador, telefono_comprador, cif_comprador, registro_comprador, producto_trasportado, imei, codigo_terminal_camion) values ( @FIS, @LIS, @PIS, @ICIS, @NCIS, @CCIS, @DNICIS, @MCIS, @RCIS, @NOCIS, @DCIS, @CPCIS, @LCIS, @PCIS, @TCIS, @CFCIS, @RECIS, @PTIS, @IMIS, @CTCIS)"
                com.CommandText = sql
                ' Each fallback value is used only if Add itself throws. An empty value is stored
                ' as it is.
                Try
                    com.Parameters.Add("@CTCIS", codigo_terminal_camion)
                Catch ex As Exception
                    com.Parameters.Add("@CTCIS", "-1")
                End Try
                Try
                    com.Parameters.Add("@FIS", fecha)
                Catch ex As Exception
                    com.Parameters.Add("@FIS", "01/01/2001")
                End Try
                Try
                    ' login and pass here are the form's fields, so the cache keeps the trimmed
                    ' name and the hashed password that inicio_sesion compares against.
                    com.Parameters.Add("@LIS", login)
                Catch ex As Exception
                    com.Parameters.Add("@LIS", "error_sin_login")
                End Try
                Try
                    com.Parameters.Add("@PIS", pass)
                Catch ex As Exception
                    com.Parameters.Add("@PIS", "error_sin_pass")
                End Try
                Try
                    com.Parameters.Add("@ICIS", id_conductor)
                Catch ex As Exception
                    com.Parameters.Add("@ICIS", "0")
                End Try
                Try
                    com.Parameters.Add("@NCIS", nombre_conductor)
                Catch ex As Exception
                    com.Parameters.Add("@NCIS", "Sin nombre conductor")
                End Try
                Try
                    com.Parameters.Add("@CCIS", codigo_conductor)
                Catch ex As Exception
                    com.Parameters.Add("@CCIS", "0")
                End Try
                Try
                    com.Parameters.Add("@DNICIS", dni_conductor)
                Catch ex As Exception
                    com.Parameters.Add("@DNICIS", "0")
                End Try
                Try
                    com.Parameters.Add("@MCIS", matricula_camion)
                Catch ex As Exception
                    com.Parameters.Add("@MCIS", "0")
                End Try
                Try
                    com.Parameters.Add("@RCIS", remolque_camion)
                Catch ex As Exception
                    com.Parameters.Add("@RCIS", "0")
                End Try
                Try
                    com.Parameters.Add("@NOCIS", nombre_comprador)
                Catch ex As Exception
                    com.Parameters.Add("@NOCIS", "0")
                End Try
                Try
                    com.Parameters.Add("@DCIS", direccion_comprador)
                Catch ex As Exception
                    com.Parameters.Add("@DCIS", "0")
                End Try
                Try
                    com.Parameters.Add("@CPCIS", cp_comprador)
                Catch ex As Exception
                    com.Parameters.Add("@CPCIS", "0")
                End Try
                Try
                    com.Parameters.Add("@LCIS", localidad_comprador)
                Catch ex As Exception
                    com.Parameters.Add("@LCIS", "0")
                End Try
                Try
                    com.Parameters.Add("@PCIS", provincia_comprador)
                Catch ex As Exception
                    com.Parameters.Add("@PCIS", "0")
                End Try
                Try
                    com.Parameters.Add("@TCIS", telefono_comprador)
                Catch ex As Exception
                    com.Parameters.Add("@TCIS", "0")
                End Try
                Try
                    com.Parameters.Add("@CFCIS", cif_comprador)
                Catch ex As Exception
                    com.Parameters.Add("@CFCIS", "0")
                End Try
                Try
                    com.Parameters.Add("@RECIS", registro_comprador)
                Catch ex As Exception
                    com.Parameters.Add("@RECIS", "0")
                End Try
                Try
                    com.Parameters.Add("@PTIS", producto_trasportado)
                Catch ex As Exception
                    com.Parameters.Add("@PTIS", "Leche")
                End Try
                Try
                    ' imei is the device serial read at load, and it is part of the offline lookup
                    ' key.
                    com.Parameters.Add("@IMIS", imei)
                Catch ex As Exception
                    com.Parameters.Add("@IMIS", "")
                End Try
                Try
                    ' A failed insert is ignored and OK is still returned, so the login goes ahead
                    ' without a cached session.
                    com.ExecuteNonQuery()
                Catch ex As Exception
                End Try

                xmlString = "OK"
            Else
                ' A non-empty route list tells iniciar_sesion to run a data refresh.
                xmlString = inserta_rutas
            End If


            If drd IsNot Nothing Then
                If drd.IsClosed = False Then drd.Close()
                drd = Nothing
            End If
            If com IsNot Nothing Then com = Nothing
            If con IsNot Nothing Then
                If con.State <> ConnectionState.Closed Then con.Close()
                con = Nothing
            End If

        Catch ex As Exception
            ' Any unexpected error makes the whole load report KO.
            xmlString = "KO"
            If drd IsNot Nothing Then
                If drd.IsClosed = False Then drd.Close()
            End If
            If com IsNot Nothing Then com = Nothing
            If con IsNot Nothing Then
                If con.State <> ConnectionState.Closed Then con.Close()
                con = Nothing
            End If

        End Try
        Return xmlString
    End Function


    ''' <summary>
    ''' Final step of every login. OK opens the routes form. Any other value triggers a lookup for a
    ''' session row from today matching login, hashed pass and imei, which still lets the user in
    ''' when found. Otherwise KO gets a generic message and any other text is shown as an error.
    ''' </summary>
    Private Sub AccesoUInicio(ByVal obj As Object)
        Dim xmlResponseText As String = System.Convert.ToString(obj)
        Select Case xmlResponseText
            Case "OK"
                Cursor.Current = Cursors.Default
                txtLogin.Text = ""
                txtPass.Text = ""
                txtLogin.Enabled = True
                txtPass.Enabled = True
                btnEntrar.Enabled = True
                ir_a_rutas()
            Case Else

                Dim fecha As String = DateTime.Now.ToString("dd/MM/yyyy")
                Dim con As New SqlServerCe.SqlCeConnection(connectionString)
                Dim da As SqlServerCe.SqlCeDataAdapter
                Dim ds As New DataSet
                Dim dt As DataTable
                Dim sql As String
                Try
                    If con IsNot Nothing Then
                        If con.State <> ConnectionState.Open Then
                            con.Open()
                        End If
                    End If
                    ' Matching on today's date, the hash and the device means the fallback works
                    ' only for a session cached today on this terminal.
                    sql = "select * from inicios_sesion where fecha=@fecha and login=@login and pass=@pass and imei=@imei"
                    da = New SqlServerCe.SqlCeDataAdapter(sql, con)
                    da.SelectCommand.Parameters.Add("@fecha", fecha)
                    da.SelectCommand.Parameters.Add("@login", login)
                    da.SelectCommand.Parameters.Add("@pass", pass)
                    da.SelectCommand.Parameters.Add("@imei", imei)
                    da.Fill(ds, "inicios_sesion")
                    da = Nothing
                    dt = ds.Tables("inicios_sesion")
                    ds = Nothing
                    If con IsNot Nothing Then
                        If con.State <> ConnectionState.Closed Then con.Close()
                        con = Nothing
                    End If
                    If dt.Rows.Count > 0 Then
                        ' Values are read by column position 4 to 9, unlike inicio_sesion, which
                        ' reads them by name, so reordering the columns of inicios_sesion changes
                        ' what these fields receive.
                        id_conductor = dt.Rows(0).Item(4).ToString
                        codigo_conductor = dt.Rows(0).Item(5).ToString
                        nombre_conductor = dt.Rows(0).Item(6).ToString
                        dni_conductor = dt.Rows(0).Item(7).ToString
                        matricula_camion = dt.Rows(0).Item(8).ToString
                        remolque_camion = dt.Rows(0).Item(9).ToString
                        Cursor.Current = Cursors.Default
                        txtLogin.Text = ""
                        txtPass.Text = ""
                        txtLogin.Enabled = True
                        txtPass.Enabled = True
                        btnEntrar.Enabled = True
                        ir_a_rutas()
                    Else
                        Cursor.Current = Cursors.Default
                        txtLogin.Enabled = True
                        txtPass.Enabled = True
                        btnEntrar.Enabled = True
                        ' KO gets a generic message. Any other text is the server's mensaje or the
                        ' no-connection text from enviarDatos.
                        If xmlResponseText = "KO" Then
                            BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("En estos momentos no se puede acceder a la aplicación.", "Información", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
                        Else
                            BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show(xmlResponseText, "ERROR", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
                        End If
                    End If
                Catch ex As Exception
                    ' A database failure here releases the objects but leaves the inputs disabled
                    ' and the wait cursor on, with no message shown.
                    If da IsNot Nothing Then da = Nothing
                    If ds IsNot Nothing Then ds = Nothing
                    If con IsNot Nothing Then
                        If con.State <> ConnectionState.Closed Then con.Close()
                        con = Nothing
                    End If
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Only a routes form that has already loaded is told to reload its routes before it is shown;
    ''' this login form stays open underneath it.
    ''' </summary>
    Public Sub ir_a_rutas()
        _ObjFormRutas = frmRutas.GetInstance
        'chk parpadeo 29112011 
        If formRutasCargado = True Then
            _ObjFormRutas.cargaRutas()
        End If
        _ObjFormRutas.Show()
    End Sub

    ''' <summary>
    ''' Only an OK result from the confirmation box goes further. It queues apagar_app, starts the
    ''' device shutdown program, disposes the detail form's controls if that form was loaded, and
    ''' then exits the application.
    ''' </summary>
    Public Sub mnSalir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnSalir.Click
        Dim respuesta As Windows.Forms.DialogResult = BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Está a punto de salir de la aplicación y de apagar el terminal.¿Está usted seguro?", "Cerrar Aplicación", BribeRia.SenseSDK.SenseMessageBoxButtons.YesNo)
        If respuesta = Windows.Forms.DialogResult.OK Then
            'registramos la salida en el servidor
            Dim cad_aux = "?accion=apagar_app" + "&imei=" + imei + "&fecha_dispositivo=" + DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
            Dim objFunc = New funciones()
            objFunc.guardar_bandeja_salida(cad_aux)
            objFunc = Nothing

            Dim myProcess As New System.Diagnostics.Process()
            Dim psi As New System.Diagnostics.ProcessStartInfo
            Try
                ' The shutdown program is started without waiting, so the remaining steps run
                ' while it begins. A launch failure is swallowed and the exit still happens.
                psi.FileName = "\windows\shutdown.exe"
                psi.Arguments = ""

                myProcess.StartInfo = psi
                myProcess.Start()
            Catch ex As Exception
            End Try
            If psi IsNot Nothing Then psi = Nothing
            If myProcess IsNot Nothing Then myProcess = Nothing

            ' formRecogidasDetalleCargado keeps GetInstance from building a detail form just so it
            ' can be disposed.
            If formRecogidasDetalleCargado = True Then
                _ObjFormRecogidaDetalle = frmRecogidaDetalle.GetInstance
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

            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Switches between the normal and the backup service. It re-reads modo_back, asks for
    ''' confirmation, writes the opposite value, then switches serviceUrl, the header and modo_app.
    ''' If the update fails, serviceUrl is set to the URL of the current mode and modo_app keeps its
    ''' value.
    ''' </summary>
    Private Sub mnModoApp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnModoApp.Click
        Dim con As New SqlServerCe.SqlCeConnection(connectionString)
        Dim com As New SqlServerCe.SqlCeCommand With {.Connection = con}
        Dim drd As SqlServerCe.SqlCeDataReader
        Try
            If con IsNot Nothing Then
                If con.State <> ConnectionState.Open Then
                    con.Open()
                End If
            End If
            Dim sql As String = ""

            sql = "select modo_back from modo_app"
            com.CommandText = sql
            drd = com.ExecuteReader
            If (drd.Read) Then
                modo_app = CInt(drd("modo_back"))
            End If
            If drd IsNot Nothing Then
                If drd.IsClosed = False Then drd.Close()
                drd = Nothing
            End If
            ' Mode 0 switches to backup. Any other stored value is treated as backup and switches
            ' to normal.
            If modo_app = 0 Then
                Dim respuesta As Windows.Forms.DialogResult = BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Está a punto de cambiar el modo de conexion de la aplicación. Está en MODO NORMAL y va a pasar a MODO BACKUP. ¿Está usted seguro?", "Modo Backup", BribeRia.SenseSDK.SenseMessageBoxButtons.YesNo)
                If respuesta = Windows.Forms.DialogResult.OK Then
                    Try
                        sql = "update modo_app set modo_back=1"
                        com.CommandText = sql
                        com.ExecuteNonQuery()

                        ' serviceUrl changes only after the database write succeeds, so the stored
                        ' mode and the live endpoint agree.
                        serviceUrl = UrlBackUp
                        senseHeaderCtrl.Text = "TRANSPORTES EJEMPLO (B)"
                        modo_app = 1
                    Catch ex As Exception
                        ' After a failed write the endpoint stays on the normal URL, matching the
                        ' unchanged stored mode.
                        serviceUrl = Url
                    End Try

                End If
            Else
                Dim respuesta As Windows.Forms.DialogResult = BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Está a punto de cambiar el modo de conexion de la aplicación. Está en MODO BACKUP y va a pasar a MODO NORMAL. ¿Está usted seguro?", "Modo Backup", BribeRia.SenseSDK.SenseMessageBoxButtons.YesNo)
                If respuesta = Windows.Forms.DialogResult.OK Then
                    Try
                        sql = "update modo_app set modo_back='0'"
                        com.CommandText = sql
                        com.ExecuteNonQuery()
                        serviceUrl = Url
                        senseHeaderCtrl.Text = "TRANSPORTES EJEMPLO"
                        modo_app = 0
                    Catch ex As Exception
                        ' After a failed write the endpoint stays on the backup URL, matching the
                        ' unchanged stored mode.
                        serviceUrl = UrlBackUp
                    End Try

                End If
            End If

            If com IsNot Nothing Then com = Nothing
            If con IsNot Nothing Then
                If con.State <> ConnectionState.Closed Then con.Close()
                con = Nothing
            End If
        Catch ex As Exception
            ' Any database error here leaves modo_app and serviceUrl as they were before the menu
            ' was used.
            If drd IsNot Nothing Then
                If drd.IsClosed = False Then drd.Close()
                drd = Nothing
            End If
            If com IsNot Nothing Then com = Nothing
            If con IsNot Nothing Then
                If con.State <> ConnectionState.Closed Then con.Close()
                con = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Hashes the UTF-8 bytes of the input. Each of the 16 digest bytes becomes two lowercase hex
    ''' digits, for 32 characters in all; for example, byte 10 becomes 0a and byte 255 becomes ff.
    ''' </summary>
    Public Shared Function GetMd5Hash(ByVal md5Hash As System.Security.Cryptography.MD5, ByVal input As String) As String

        ' Convert the input string to a byte array and compute the hash.
        Dim data As Byte() = md5Hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(input))

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As New System.Text.StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Integer
        For i = 0 To data.Length - 1
            sBuilder.Append(data(i).ToString("x2"))
        Next i

        ' Return the hexadecimal string.
        Return sBuilder.ToString()

    End Function 'GetMd5Hash

    ' Verify a hash against a string.
    Public Shared Function VerifyMd5Hash(ByVal md5Hash As System.Security.Cryptography.MD5, ByVal input As String, ByVal hash As String) As Boolean
        ' Hash the input.
        Dim hashOfInput As String = GetMd5Hash(md5Hash, input)

        ' Create a StringComparer an compare the hashes.
        Dim comparer As StringComparer = StringComparer.OrdinalIgnoreCase

        ' The comparison ignores case, so a stored uppercase hash still matches the lowercase
        ' output of GetMd5Hash.
        If 0 = comparer.Compare(hashOfInput, hash) Then
            Return True
        Else
            Return False
        End If
    End Function 'VerifyMd5Hash
    ''' <summary>
    ''' Empty handler: tapping the picture does nothing.
    ''' </summary>
    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click

    End Sub

    Private Sub senseHeaderCtrl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles senseHeaderCtrl.Click

    End Sub
End Class
