Imports tecladoNumericoIntermec

''' <summary>Start, login, backup mode, log out and switch off (login screen and routes menu).</summary>
Public Class LoginTests
    <Fact>
    Public Sub StartQueuesInicioAppChoosesTheServiceSetsTheNumericKeypadAndShowsLogin()
        Terminal.Run(Sub()
                         ' The plane is set to Normal first, so the later check proves that
                         ' showing the login screen itself switches the keypad to SP1.
                         CN50KeyboardPlane.KeyBoardPlane = CN50KeyboardPlane.KeyBoardPlanes.Normal
                         Dim inicio As frmInicio = frmInicio.GetInstance
                         inicio.Show()

                         Assert.True(inicio.Visible)
                         Assert.Equal("TRANSPORTES EJEMPLO", Terminal.Find(Of Control)(inicio, "senseHeaderCtrl").Text)
                         ' Starting queues exactly one inicio_app request, and its variables carry
                         ' the device IMEI.
                         Assert.Contains("&imei=352000000000001&", CStr(Terminal.Outbox("inicio_app").Single()("variables")))
                         ' With backup mode off in modo_app, the start selects the normal service
                         ' address.
                         Assert.Equal(Url, serviceUrl)
                         Assert.Equal(CN50KeyboardPlane.KeyBoardPlanes.SP1, CN50KeyboardPlane.GetCurrentPlane())
                         Assert.Equal("*"c, Terminal.Find(Of TextBox)(inicio, "txtPass").PasswordChar)
                     End Sub)
    End Sub

    <Fact>
    Public Sub StartInBackupModeUsesTheBackupService()
        Terminal.Run(Sub()
                         ' The backup flag is stored before the login form is first created, so
                         ' the start reads it, picks UrlBackUp and marks the header with " (B)".
                         Terminal.Execute("update modo_app set modo_back=1")
                         Dim inicio As frmInicio = frmInicio.GetInstance
                         inicio.Show()

                         Assert.Equal(UrlBackUp, serviceUrl)
                         Assert.Equal("TRANSPORTES EJEMPLO (B)", Terminal.Find(Of Control)(inicio, "senseHeaderCtrl").Text)
                     End Sub)
    End Sub

    <Fact>
    Public Sub AnEmptyUserOrPasswordIsRefusedWithAMessage()
        Terminal.Run(Sub()
                         ' Two refused attempts, each adding one message in order: first for the
                         ' empty user, then for the empty password. The routes screen is never
                         ' created and the Enter button stays usable.
                         Terminal.LogIn("", "1234")
                         Terminal.LogIn("juan", "")

                         Assert.Contains("El campo usuario es obligatorio", Terminal.Messages(0))
                         Assert.Contains("El campo contraseña es obligatorio", Terminal.Messages(1))
                         Assert.True(frmRutas.IsNothing)
                         Assert.True(frmInicio.GetInstance.btnEntrar.Enabled)
                     End Sub)
    End Sub

    <Fact>
    Public Sub AFirstLoginIsCheckedByTheServiceLoadsTheDriversDataAndShowsTheRoutes()
        Terminal.Run(Sub()
                         ' With no stored session, the service is consulted. The data update runs
                         ' with two messages and the driver's routes are listed.
                         Terminal.LogIn("juan", "1234")

                         Assert.Contains("Es necesario una actualización de los datos", Terminal.Messages(0))
                         Assert.Contains("Los datos de la aplicación se han actualizado correctamente.", Terminal.Messages(1))
                         Assert.True(frmRutas.GetInstance.Visible)
                         ' Skip(1) drops the list's header line. The route names follow the shown
                         ' order, with "RECOGIDAS FUERA DE RUTA" first.
                         Assert.Equal({"RECOGIDAS FUERA DE RUTA", "RUTA NORTE", "RUTA SUR"}, Terminal.ListTexts(frmRutas.GetInstance).Skip(1))
                         Dim session As DataRow = Terminal.Query("select * from inicios_sesion").Rows.Cast(Of DataRow).Single()
                         Assert.Equal("juan", session("login"))
                         ' The stored pass is not the typed text. It is the same 32-hex-digit
                         ' value a later login sends as clave in its check_actualizacion request.
                         Assert.Equal("81dc9bdb52d04dc20036dbd8313ed055", session("pass"))
                         Assert.Equal("JUAN PEREZ GOMEZ", nombre_conductor)
                         Assert.Equal({"101", "102", "0"}, From r As DataRow In Terminal.Query("select codigo_ruta from rutas_x_conductor where id_conductor='7'").Rows Select CStr(r(0)))
                     End Sub)
    End Sub

    <Fact>
    Public Sub ALaterLoginUsesTheStoredSessionAndQueuesItsCheck()
        Terminal.Run(Sub()
                         Terminal.LogIn("juan", "1234")
                         Terminal.Menu(frmRutas.GetInstance, "Cerrar Sesión")
                         ' Cleared so that the empty-messages check below only sees the second
                         ' login.
                         Terminal.Messages.Clear()

                         ' This login succeeds from the stored inicios_sesion row, with no
                         ' messages. It queues one check_actualizacion request carrying the login
                         ' and the stored value instead of calling the service at once.
                         Terminal.LogIn("juan", "1234")

                         Assert.Empty(Terminal.Messages)
                         Assert.True(frmRutas.GetInstance.Visible)
                         Assert.Contains("&login=juan&clave=81dc9bdb52d04dc20036dbd8313ed055&", CStr(Terminal.Outbox("check_actualizacion").Single()("variables")))
                     End Sub)
    End Sub

    <Fact>
    Public Sub AWrongPasswordShowsTheServicesMessageAndNoConnectionShowsItsOwn()
        Terminal.Run(Sub()
                         ' The service rejects the password and its own text is shown as the only
                         ' message.
                         Terminal.LogIn("juan", "4321")
                         Assert.Contains("Usuario o contraseña incorrectos.", Terminal.Messages.Single())

                         ' The service address is pointed at a local port where the request fails,
                         ' which must yield the no-connection message as the second message.
                         serviceUrl = "http://127.0.0.1:9/mobile/act.v3.php"
                         Terminal.LogIn("juan", "1234")
                         Assert.Contains("En estos momentos no tiene conexión a internet.", Terminal.Messages(1))

                         Assert.True(frmRutas.IsNothing)
                         ' Neither failed login stores a session row, and the routes screen is
                         ' never created.
                         Assert.Equal(0, Terminal.Query("select * from inicios_sesion").Rows.Count)
                     End Sub)
    End Sub

    <Fact>
    Public Sub TheBackupMenuSwitchesTheServiceBackAndForthAndKeepsTheMode()
        Terminal.Run(Sub()
                         Dim inicio As frmInicio = frmInicio.GetInstance
                         inicio.Show()

                         ' The first Backup tap switches to the backup service, stores modo_back=1
                         ' and adds " (B)" to the header. The query returns the column as Long,
                         ' hence 1L.
                         Terminal.Menu(inicio, "Backup")
                         Assert.Equal(UrlBackUp, serviceUrl)
                         Assert.Equal(1L, Terminal.Query("select modo_back from modo_app").Rows(0)(0))
                         Assert.Equal("TRANSPORTES EJEMPLO (B)", Terminal.Find(Of Control)(inicio, "senseHeaderCtrl").Text)

                         ' The queued Cancel answers the dialog of the next Backup tap, so the
                         ' mode stays on backup.
                         Terminal.Answers.Enqueue(DialogResult.Cancel)
                         Terminal.Menu(inicio, "Backup")
                         Assert.Equal(UrlBackUp, serviceUrl)

                         ' A third tap, answered by default, switches back to the normal address
                         ' and stores 0.
                         Terminal.Menu(inicio, "Backup")
                         Assert.Equal(Url, serviceUrl)
                         Assert.Equal(0L, Terminal.Query("select modo_back from modo_app").Rows(0)(0))
                     End Sub)
    End Sub

    <Fact>
    Public Sub LoggingOutGoesBackToAnEmptyLoginScreen()
        Terminal.Run(Sub()
                         Terminal.LogIn("juan", "1234")

                         ' Logging out returns to the login form with the user field emptied and
                         ' enabled again.
                         Terminal.Menu(frmRutas.GetInstance, "Cerrar Sesión")

                         Dim inicio As frmInicio = frmInicio.GetInstance
                         Assert.True(inicio.Visible)
                         Assert.Equal("", Terminal.Find(Of TextBox)(inicio, "txtLogin").Text)
                         Assert.True(Terminal.Find(Of TextBox)(inicio, "txtLogin").Enabled)
                     End Sub)
    End Sub

    <Fact>
    Public Sub SwitchingOffQueuesApagarAppAndClosesTheProgram()
        Terminal.Run(Sub()
                         Terminal.LogIn("juan", "1234")
                         Dim rutas As frmRutas = frmRutas.GetInstance

                         ' Switching off shows the exit warning as the last message, queues one
                         ' apagar_app request and leaves neither the routes nor the login instance
                         ' alive.
                         Terminal.Menu(rutas, "Apagar")
                         rutas.tmrTickerEnvio.Enabled = False ' the closed form's sending timer would go on in the next tests

                         Assert.Contains("Está a punto de salir de la aplicación", Terminal.Messages.Last())
                         Assert.Single(Terminal.Outbox("apagar_app"))
                         Assert.True(frmRutas.IsNothing)
                         Assert.True(frmInicio.IsNothing)
                     End Sub)
    End Sub
End Class
