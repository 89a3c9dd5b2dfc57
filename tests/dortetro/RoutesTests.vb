''' <summary>The routes screen: its list, the outbox sending, data updates and closing the collection.</summary>
Public Class RoutesTests
    <Fact>
    Public Sub TheRoutesAreListedByStateAndATapOpensThatRoutesPickups()
        Terminal.Run(Sub()
                         Terminal.LogIn("juan", "1234")
                         ' Sets route 101 to state 1, so its entry on the pickups screen later
                         ' shows "[Iniciada]". Reloading the list afterwards makes the routes
                         ' screen read the changed row.
                         Terminal.Execute("update rutas set estado=1 where codigo='101'")
                         Dim rutas As frmRutas = frmRutas.GetInstance

                         Terminal.Menu(rutas, "Recargar Contenido")
                         ' Skip(1) drops the first row of the list, because ListTexts keeps
                         ' dividers. The expected order puts the outside-route entry first, then
                         ' RUTA SUR, then RUTA NORTE.
                         Assert.Equal({"RECOGIDAS FUERA DE RUTA", "RUTA SUR", "RUTA NORTE"}, Terminal.ListTexts(rutas).Skip(1))

                         Terminal.Tap(rutas, "RUTA NORTE")
                         Dim recogidas As frmRecogidas = frmRecogidas.GetInstance
                         Assert.True(recogidas.Visible)
                         ' The tap leaves the tapped route's code in the shared codigo_ruta. RUTA
                         ' NORTE is route 101, the row changed above.
                         Assert.Equal("101", codigo_ruta)
                         ' Row 1 of the pickups list is the route header, which joins the route
                         ' name with its state label.
                         Assert.Equal("-----RUTA NORTE-----[Iniciada]", Terminal.ListTexts(recogidas)(1))
                     End Sub)
    End Sub

    <Fact>
    Public Sub TheOutboxIsSentOneRowAtATimeInOrderAndEachSentRowIsMarked()
        Terminal.Run(Sub()
                         ' Lowers the sending interval from the 30 that Reset restores, so that
                         ' sending starts within PumpUntil's default 20-second limit.
                         intervaloEnvio = 1
                         Terminal.LogIn("juan", "1234")
                         ' Captures the queued variables in id order before anything is sent,
                         ' which is the order the service must receive them in.
                         Dim queued As String() = (From r As DataRow In Terminal.Query("select variables from bandeja_salida order by id").Rows Select CStr(r(0))).ToArray()

                         ' Waits until no row is left unsent and the single semaforo row is
                         ' inactive, so that no sending is still under way when the log is read.
                         Terminal.PumpUntil(Function() Terminal.Query("select * from bandeja_salida where enviado<>1").Rows.Count = 0 AndAlso
                                                       Terminal.Query("select * from semaforo where activo=0").Rows.Count = 1)

                         Dim received As String() = File.ReadAllLines(Terminal.ServiceLog)
                         Assert.Equal(queued.Length, received.Length)
                         ' Log line i must contain queued row i followed by "&fecha_envio=". This
                         ' proves rows went out in id order, each with a send time appended.
                         For i As Integer = 0 To queued.Length - 1
                             Assert.Contains(queued(i) & "&fecha_envio=", received(i))
                         Next
                         ' Substring(8) strips the 8 characters of "?accion=", the same prefix
                         ' Outbox matches. For example, "?accion=inicio_app&..." becomes
                         ' "inicio_app".
                         Assert.Equal({"inicio_app", "inicio_peticion_actualizacion", "fin_peticion_actualizacion", "fin_actualizacion"}, From q In queued Select q.Split("&"c)(0).Substring(8))

                         Terminal.Menu(frmRutas.GetInstance, "Envios de Datos")
                         ' On the outbox screen, row 1 reports that nothing is pending and row 3
                         ' shows the last row sent, id 4.
                         Assert.Equal("Sin envios pendientes.", Terminal.ListTexts(frmBandejaSalida.GetInstance)(1))
                         Assert.StartsWith("[4] fin_actualizacion ", Terminal.ListTexts(frmBandejaSalida.GetInstance)(3))
                     End Sub)
    End Sub

    <Fact>
    Public Sub ARowTheServiceAnswersKOStaysUnsentAndIsSentAgain()
        Terminal.Run(Sub()
                         intervaloEnvio = 1
                         Terminal.LogIn("juan", "1234")
                         ' Keeps the real service data so it can be put back. A bare "<datos>"
                         ' makes the service answer in a way that marks no row as sent.
                         Dim data As String = File.ReadAllText(Terminal.ServiceData)
                         File.WriteAllText(Terminal.ServiceData, "<datos>")

                         ' Pumps events for two seconds so the timer can make its sending attempts
                         ' against the broken data.
                         Dim until As DateTime = DateTime.Now.AddSeconds(2)
                         Terminal.PumpUntil(Function() DateTime.Now > until)
                         Assert.Equal(0, Terminal.Query("select * from bandeja_salida where enviado=1").Rows.Count)

                         ' With the data restored, the same rows go out again until none is left
                         ' with enviado=0. The log is then expected to hold four lines.
                         File.WriteAllText(Terminal.ServiceData, data)
                         Terminal.PumpUntil(Function() Terminal.Query("select * from bandeja_salida where enviado=0").Rows.Count = 0)
                         Assert.Equal(4, File.ReadAllLines(Terminal.ServiceLog).Length)
                     End Sub)
    End Sub

    <Fact>
    Public Sub AForcedUpdateIsQueuedOnceAndASecondWhilePendingIsRefused()
        Terminal.Run(Sub()
                         Terminal.LogIn("juan", "1234")

                         ' The second pick comes while the first request is still queued. It is
                         ' refused with a message, which is answered OK because Answers is empty.
                         Terminal.Menu(frmRutas.GetInstance, "Actualizar Datos")
                         Terminal.Menu(frmRutas.GetInstance, "Actualizar Datos")

                         Assert.Single(Terminal.Outbox("actualizacion_manual"))
                         Assert.Contains("Ya hay una solicitud de actualización pendiente.", Terminal.Messages.Last())
                     End Sub)
    End Sub

    <Fact>
    Public Sub WhenTheServiceAsksForAnUpdateTheDriverIsOfferedItAndTheDataIsReloaded()
        Terminal.Run(Sub()
                         intervaloEnvio = 1
                         Terminal.LogIn("juan", "1234")
                         ' Empties ganaderos, so that the four rows counted at the end can only
                         ' have come from the service's reload.
                         Terminal.Execute("delete from ganaderos")

                         Terminal.Menu(frmRutas.GetInstance, "Actualizar Datos")

                         ' Waits for both the update prompt and the final success message. The
                         ' prompt is accepted with OK because Answers is empty.
                         Terminal.PumpUntil(Function() Terminal.Messages.Any(Function(m) m.Contains("Es necesario una actualización de las rutas.")) AndAlso
                                                       Terminal.Messages.Last().Contains("se han actualizado correctamente"))
                         Assert.Equal(4, Terminal.Query("select * from ganaderos").Rows.Count)
                     End Sub)
    End Sub

    <Fact>
    Public Sub WhenTheServiceRefusesAStoredSessionItIsDroppedAndTheLoginScreenShown()
        Terminal.Run(Sub()
                         intervaloEnvio = 1
                         Terminal.LogIn("juan", "1234")
                         Terminal.Menu(frmRutas.GetInstance, "Cerrar Sesión")
                         ' Changes the password the service holds for this login. The session
                         ' stored by the first login no longer matches it.
                         File.WriteAllText(Terminal.ServiceData, File.ReadAllText(Terminal.ServiceData).Replace("login=""juan"" password=""1234""", "login=""juan"" password=""9999"""))

                         Terminal.LogIn("juan", "1234")
                         ' The routes screen opens at once from the stored session. Only the
                         ' service's later refusal removes the session and brings back the login
                         ' screen.
                         Assert.True(frmRutas.GetInstance.Visible)

                         Terminal.PumpUntil(Function() Terminal.Messages.Last().Contains("tendra que identificarse de nuevo"))
                         Assert.Equal(0, Terminal.Query("select * from inicios_sesion").Rows.Count)
                         Assert.True(frmInicio.GetInstance.Visible)
                     End Sub)
    End Sub

    <Fact>
    Public Sub ADataUpdateEmptiesTheTablesAndReloadsThemFromTheService()
        Terminal.Run(Sub()
                         Terminal.LogIn("juan", "1234")
                         ' Adds an old route 999 and a trasvase row, so the test can show that the
                         ' update empties both tables.
                         Terminal.Execute("insert into rutas (codigo, nombre) values ('999', 'RUTA ANTIGUA'); insert into trasvase (litros) values ('5')")

                         Assert.True(New funciones().actualizacion_datos(""))

                         ' After the reload, rutas holds exactly the service's routes, 101, 102
                         ' and 0, in that order.
                         Assert.Equal({"101", "102", "0"}, From r As DataRow In Terminal.Query("select codigo from rutas").Rows Select CStr(r(0)))
                         Assert.Equal(0, Terminal.Query("select * from trasvase").Rows.Count)
                         Assert.Equal(5, Terminal.Query("select * from recogidas").Rows.Count)
                         Assert.Equal(3, Terminal.Query("select * from incidencias").Rows.Count)
                         ' Two fin_actualizacion rows are queued: one from the login's own update
                         ' and one from this call.
                         Assert.Equal(2, Terminal.Outbox("fin_actualizacion").Length)

                         id_conductor = "99"
                         ' With id_conductor "99", the call returns False and rutas still has
                         ' three rows.
                         Assert.False(New funciones().actualizacion_datos(""))
                         Assert.Equal(3, Terminal.Query("select * from rutas").Rows.Count)
                     End Sub)
    End Sub

    <Fact>
    Public Sub ClosingTheCollectionResetsThePickupsAndQueuesTheClose()
        Terminal.Run(Sub()
                         Dim recogidas As frmRecogidas = Terminal.OpenRoute("RUTA NORTE")
                         ' Saves 1250 litres with no temperature and tank 1 checked. This gives
                         ' the close a pickup to reset.
                         Terminal.SavePickup(recogidas, "[5001] GANADERIA CASA VELLA", "1250", "", 1)
                         ' Queues a trasvase row so the close can be seen to empty that table.
                         Call New funciones().guardar_trasvase("1", "9", "800", 0)

                         Terminal.Menu(recogidas, "Cerrar Recogida")

                         Assert.Contains("El cierre de recogida se ha hecho correctamente.", Terminal.Messages.Last())
                         Assert.Equal(0, Terminal.Query("select * from recogidas where estado<>0 or litros<>''").Rows.Count)
                         Assert.Equal(0, Terminal.Query("select * from ganaderos where estado<>0").Rows.Count)
                         Assert.Equal(0, Terminal.Query("select * from trasvase").Rows.Count)
                         ' Exactly one close is queued, and it carries route 101, the code of RUTA
                         ' NORTE.
                         Assert.Contains("&codigo_ruta=101&", CStr(Terminal.Outbox("iniciar_finalizar_ruta").Single()("variables")))
                         Assert.True(frmRutas.GetInstance.Visible)
                     End Sub)
    End Sub
End Class
