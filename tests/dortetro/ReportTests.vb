''' <summary>Transfers, the day report and the outbox screen.</summary>
Public Class ReportTests
    ''' <summary>
    ''' Logs in and opens the transfer screen through the routes menu. It returns the same singleton
    ''' instance the menu showed.
    ''' </summary>
    Private Shared Function OpenTransfer() As frmTrasvase
        Terminal.LogIn("juan", "1234")
        Terminal.Menu(frmRutas.GetInstance, "Trasvase/Enlace/Descarga")
        Return frmTrasvase.GetInstance
    End Function

    <Fact>
    Public Sub ATransferIsSavedAndQueuedWithItsKindTanksDestinationAndLitres()
        Terminal.Run(Sub()
                         Dim trasvase As frmTrasvase = OpenTransfer()
                         Assert.True(trasvase.Visible)
                         ' Index 1 is Enlace, so the row is stored with tipo 1 and listed as
                         ' ENLACE in the outbox screen.
                         trasvase.cbTipo.SelectedIndex = 1
                         trasvase.chkDeposito1.Checked = True
                         trasvase.chkDeposito3.Checked = True
                         trasvase.txtCisterna.Text = "9"
                         trasvase.txtLitros.Text = "3000"

                         trasvase.btnGuardar.PerformClick()

                         Assert.Contains("Los datos se han guardado correctamente.", Terminal.Messages.Last())
                         Assert.False(trasvase.Visible)
                         Dim row As DataRow = Terminal.Query("select * from trasvase").Rows.Cast(Of DataRow).Single()
                         ' Besides the entered values, the row takes the driver id (7), the truck
                         ' plate and the device IMEI.
                         Assert.Equal({"1,3", "9", "3000", "7", "1234ABC", "352000000000001"}, {row("depositos"), row("cisterna"), row("litros"), row("id_conductor"), row("matricula"), row("imei")})
                         Assert.Equal(1L, row("tipo"))
                         Assert.Contains("&depositos=1,3&cisterna=9&litros=3000&", CStr(Terminal.Outbox("trasvase").Single()("variables")))
                         ' The request ends with the kind, the terminal code and
                         ' id_bandeja_salida, which equals the id of the outbox row that holds
                         ' this request.
                         Assert.EndsWith("&tipo=1&codigo_terminal=T01&id_bandeja_salida=" & CStr(Terminal.Outbox("trasvase").Single()("id")), CStr(Terminal.Outbox("trasvase").Single()("variables")))

                         Terminal.Menu(frmRutas.GetInstance, "Envios de Datos")
                         ' The transfer is the fifth outbox row, because login has already queued
                         ' four requests.
                         Assert.Contains(Terminal.ListTexts(frmBandejaSalida.GetInstance), Function(t) t.StartsWith("[5] TRASVASE ") AndAlso t.Contains(" ENLACE "))
                     End Sub)
    End Sub

    <Fact>
    Public Sub ATransferNeedsValidLitresAndATank()
        Terminal.Run(Sub()
                         Dim trasvase As frmTrasvase = OpenTransfer()
                         trasvase.chkDeposito2.Checked = True
                         ' Checks run in order: empty litres, then the litres format, then the
                         ' tanks. The form stays open and no row is written at any step.
                         trasvase.btnGuardar.PerformClick()
                         Assert.Contains("El dato de los litros está vacio", Terminal.Messages.Last())

                         trasvase.txtLitros.Text = "30a"
                         trasvase.btnGuardar.PerformClick()
                         Assert.Contains("El dato de los litros es incorrecto", Terminal.Messages.Last())

                         trasvase.txtLitros.Text = "300"
                         trasvase.chkDeposito2.Checked = False
                         trasvase.btnGuardar.PerformClick()
                         Assert.Contains("Es obligatorio seleccionar al menos un deposito.", Terminal.Messages.Last())

                         Assert.True(trasvase.Visible)
                         Assert.Equal(0, Terminal.Query("select * from trasvase").Rows.Count)
                     End Sub)
    End Sub

    <Fact>
    Public Sub TheDayReportListsPickupsAndTransfersWithTotalsAndPrintsThem()
        Terminal.Run(Sub()
                         Dim recogidas As frmRecogidas = Terminal.OpenRoute("RUTA NORTE")
                         Terminal.SavePickup(recogidas, "[5001] GANADERIA CASA VELLA", "1250.5", "4.2", 1)
                         ' Saved directly with tipo 2, which the report shows as DESCARGA with its
                         ' destination tank in brackets.
                         Call New funciones().guardar_trasvase("1,2", "9", "3000", 2)

                         Terminal.Menu(recogidas, "Imprimir Ruta Día")

                         Dim informe As frmInformeRuta = frmInformeRuta.GetInstance
                         Assert.True(informe.Visible)
                         Dim texts As String() = Terminal.ListTexts(informe)
                         ' The farm name is cut to 16 characters on screen, and litres are shown
                         ' with a comma decimal.
                         Assert.Equal("[5001] GANADERIA CASA V (1250,5 lts.)", texts(2))
                         Assert.EndsWith("] DESCARGA [9] (3000 lts.)", texts(3))
                         ' The total is pickups minus transfers: 1250,5 - 3000 = -1749,5.
                         Assert.Equal({"---Total Recogidas: 1250,5 lts", "---Total Trasvases: 3000 lts", "---TOTAL: -1749,5 lts"}, texts.Skip(5))

                         ' A session with no trailer plate still prints the buyer and the driver.
                         Terminal.Execute("update inicios_sesion set remolque_camion=NULL")
                         Terminal.Menu(informe, "Imprimir")

                         Dim report As String = Terminal.Printed()
                         Assert.Contains("INFORME DE RUTA [", report)
                         Assert.Contains(" 5001 GANADERIA CASA VELLA", report)
                         ' The printed report uses the comma format for litres and temperature,
                         ' and S for a sample.
                         Assert.Contains(" LITROS:1250,5   TEMP(oC).:4,2   MUESTRA:S", report)
                         Assert.Contains("------------------- DESCARGA -------------------", report)
                         Assert.Contains("---------- TOTAL LITROS: -1749,5 LTS.", report)
                         ' With remolque_camion set to NULL, the buyer line and the driver's name
                         ' with his document still print.
                         Assert.Contains("COMPRADOR: LACTEOS MODELO, S.L.", report)
                         Assert.Contains("[JUAN PEREZ GOMEZ 00000000T]", report)

                         ' A database it can't read gives a report with no data.
                         Terminal.Execute("drop table trasvase")
                         Terminal.Menu(recogidas, "Imprimir Ruta Día")
                         ' Dropping only the trasvase table empties the whole report: even the
                         ' saved pickup is not listed.
                         Assert.Equal("Sin datos desde última descarga.", Terminal.ListTexts(informe).Last())
                     End Sub)
    End Sub

    <Fact>
    Public Sub TheOutboxScreenListsPendingAndSentRowsAndATapDeletesARowWithANotice()
        Terminal.Run(Sub()
                         Terminal.LogIn("juan", "1234")
                         ' Rows 1 and 2 are marked sent. The list shows pending rows first (4 then
                         ' 3 in this order), then sent rows (2 then 1), with an extra line between
                         ' the groups.
                         Terminal.Execute("update bandeja_salida set enviado=1 where id<=2")
                         Terminal.Menu(frmRutas.GetInstance, "Envios de Datos")
                         Dim bandeja As frmBandejaSalida = frmBandejaSalida.GetInstance

                         Dim texts As String() = Terminal.ListTexts(bandeja)
                         Assert.StartsWith("[3] FIN_PETICION_ACTUALIZACION ", texts(1))
                         Assert.StartsWith("[4] FIN_ACTUALIZACION ", texts(2))
                         Assert.StartsWith("[2] inicio_peticion_actualizacion ", texts(4))
                         Assert.StartsWith("[1] inicio_app ", texts(5))

                         ' Tapping deletes the row and queues a notice that repeats its request
                         ' with borrado=1, pendiente set to 1 for an unsent row and 0 for a sent
                         ' one, and the notice's own id.
                         Terminal.Tap(bandeja, texts(1))
                         Terminal.Tap(bandeja, texts(5))

                         Dim notices As String() = (From r As DataRow In Terminal.Query("select variables || ' ' || enviado from bandeja_salida where variables like '%&borrado=1%' order by id").Rows Select CStr(r(0))).ToArray()
                         Assert.Equal(2, notices.Length)
                         Assert.StartsWith("?accion=fin_peticion_actualizacion&", notices(0))
                         Assert.EndsWith("&borrado=1&pendiente=1&id_bandeja_salida=5 0", notices(0))
                         Assert.StartsWith("?accion=inicio_app&", notices(1))
                         ' The notice for the already sent row is stored as sent (enviado 1), so
                         ' it is not sent again.
                         Assert.EndsWith("&borrado=1&pendiente=0&id_bandeja_salida=6 1", notices(1))
                         ' The deleted rows are gone, and the two notices appear in the list as
                         ' rows 5 and 6.
                         Assert.Equal(0, Terminal.Query("select * from bandeja_salida where id in (1, 3)").Rows.Count)
                         Assert.Contains(Terminal.ListTexts(bandeja), Function(t) t.StartsWith("[5] FIN_PETICION_ACTUALIZACION "))
                         Assert.Contains(Terminal.ListTexts(bandeja), Function(t) t.StartsWith("[6] inicio_app "))

                         ' The pending row's notice names two ids, the deleted row's and its own; it is sent and marked sent once.
                         frmRutas.GetInstance.tmrTickerEnvio.Interval = 1000
                         ' With the faster sending timer, this pumps until no row is left unsent.
                         ' The service log must then hold exactly one pendiente=1 notice.
                         Terminal.PumpUntil(Function() Terminal.Query("select * from bandeja_salida where enviado=0").Rows.Count = 0)
                         Assert.Single(File.ReadAllLines(Terminal.ServiceLog), Function(l) l.Contains("&borrado=1&pendiente=1&"))
                     End Sub)
    End Sub

    <Fact>
    Public Sub TheOutboxScreenRefreshesOnItsTimerAndCanRestartTheSending()
        Terminal.Run(Sub()
                         Terminal.LogIn("juan", "1234")
                         ' A short interval makes the outbox screen refresh quickly, so a newly
                         ' queued row shows up while messages are pumped.
                         intervaloEnvio = 1
                         Terminal.Menu(frmRutas.GetInstance, "Envios de Datos")
                         Dim bandeja As frmBandejaSalida = frmBandejaSalida.GetInstance
                         Dim firstTimer As Timer = bandeja.tmrTickerEnvioBandeja

                         Call New funciones().guardar_bandeja_salida("?accion=prueba&imei=352000000000001")
                         Terminal.PumpUntil(Function() Terminal.ListTexts(bandeja).Any(Function(t) t.StartsWith("[5] PRUEBA")))
                         ' Once the new row (id 5) is listed, the timer the screen had when it
                         ' opened is no longer enabled.
                         Assert.False(firstTimer.Enabled)

                         frmRutas.GetInstance.tmrTickerEnvio.Enabled = False
                         ' The semaforo row is set active with the current time, and the sending
                         ' timer is stopped first. Restarting must re-enable that timer and clear
                         ' activo to 0.
                         Terminal.Execute("update semaforo set activo=1, fecha='" & DateTime.Now & "'")
                         Terminal.Menu(bandeja, "Reiniciar Envio de Datos")
                         Assert.True(frmRutas.GetInstance.tmrTickerEnvio.Enabled)
                         Assert.Equal(0L, Terminal.Query("select activo from semaforo").Rows(0)(0))

                         ' A database it can't read gives an empty outbox screen.
                         Terminal.Execute("drop table bandeja_salida")
                         Terminal.Menu(frmRutas.GetInstance, "Envios de Datos")
                         Assert.Equal("No hay envios guardados.", Terminal.ListTexts(bandeja).Last())

                         ' Closed directly, the screen stops refreshing.
                         bandeja.Close()
                         ' After a direct close, messages are pumped for 2.5 seconds while the
                         ' closed screen's timer would otherwise keep refreshing.
                         Dim until As DateTime = DateTime.Now.AddSeconds(2.5)
                         Terminal.PumpUntil(Function() DateTime.Now > until)
                     End Sub)
    End Sub

    <Fact>
    Public Sub DeletingTheDataEmptiesTheTablesReloadsThemAndKeepsTheOutbox()
        Terminal.Run(Sub()
                         Terminal.LogIn("juan", "1234")
                         ' A transfer is saved before the data is cleared, to check that its
                         ' queued request survives.
                         Call New funciones().guardar_trasvase("1", "9", "800", 0)
                         Terminal.Menu(frmRutas.GetInstance, "Envios de Datos")

                         ' Clearing the data empties trasvase and reloads the three routes. The
                         ' outbox keeps the transfer's request, and the routes screen is shown
                         ' again.
                         Terminal.Menu(frmBandejaSalida.GetInstance, "Borrar Datos")

                         Assert.Contains("se han actualizado correctamente", Terminal.Messages.Last())
                         Assert.Equal(0, Terminal.Query("select * from trasvase").Rows.Count)
                         Assert.Equal(3, Terminal.Query("select * from rutas").Rows.Count)
                         Assert.Single(Terminal.Outbox("trasvase"))
                         Assert.True(frmRutas.GetInstance.Visible)
                     End Sub)
    End Sub
End Class
