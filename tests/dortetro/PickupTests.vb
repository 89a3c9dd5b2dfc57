''' <summary>The pickups of a route, the pickup detail with its checks, saving, printing and empty receipts.</summary>
Public Class PickupTests
    <Fact>
    Public Sub ThePickupsAreListedByFarmOrderAndATapOpensThatPickup()
        Terminal.Run(Sub()
                         Dim recogidas As frmRecogidas = Terminal.OpenRoute("RUTA NORTE")

                         ' Skip(3).Take(3) reads the three lines after the list's first three.
                         ' Farm 5002 appears twice, once for each of its pickups on the route. The
                         ' last line reports that no pickup is done yet.
                         Assert.Equal({"[5001] GANADERIA CASA VELLA", "[5002] EXPLOTACION O PORTO", "[5002] EXPLOTACION O PORTO"}, Terminal.ListTexts(recogidas).Skip(3).Take(3))
                         Assert.Equal("Sin recogidas hechas.", Terminal.ListTexts(recogidas).Last())

                         ' The extra argument 1 picks between the two lines with the same text.
                         ' The detail opens with the farm's name in its header and its SIMOGAN
                         ' code in lblSimogan.
                         Terminal.Tap(recogidas, "[5002] EXPLOTACION O PORTO", 1)
                         Dim detalle As frmRecogidaDetalle = frmRecogidaDetalle.GetInstance
                         Assert.True(detalle.Visible)
                         Assert.Equal("EXPLOTACION O PORTO", Terminal.Find(Of Control)(detalle, "ssHRecogidaDetalle").Text)
                         Assert.Equal("ES270010003", detalle.lblSimogan.Text)
                     End Sub)
    End Sub

    <Fact>
    Public Sub SavingAPickupStoresItQueuesItStartsTheRouteAndGoesBackToThePickups()
        Terminal.Run(Sub()
                         Dim recogidas As frmRecogidas = Terminal.OpenRoute("RUTA NORTE")

                         ' Saves litres "1250.5", temperature "4.2" and tanks 1 and 3, which the
                         ' pickup stores as "1,3". Litres and temperature are kept with the dot as
                         ' typed, and the date as dd/MM/yyyy.
                         Dim detalle As frmRecogidaDetalle = Terminal.SavePickup(recogidas, "[5001] GANADERIA CASA VELLA", "1250.5", "4.2", 1, 3)

                         Assert.Contains("Los datos se han guardado correctamente.", Terminal.Messages.Last())
                         Dim pickup As DataRow = Terminal.Query("select * from recogidas where codigo_ganadero='5001'").Rows(0)
                         Assert.Equal({"1250.5", "4.2", "1,3", "1", "1", "Sin incidencia", "352000000000001", DateTime.Now.ToString("dd/MM/yyyy")},
                                      {pickup("litros"), pickup("temperatura"), pickup("cisterna"), pickup("muestra"), pickup("id_incidencia"), pickup("incidencia"), pickup("imei"), pickup("fecha")})
                         ' Saving moves the pickup, its farm and its route (101) to estado 1.
                         Assert.Equal(1L, pickup("estado"))
                         Assert.Equal(1L, Terminal.Query("select estado from ganaderos where codigo='5001'").Rows(0)(0))
                         Assert.Equal(1L, Terminal.Query("select estado from rutas where codigo='101'").Rows(0)(0))
                         ' Exactly one "recogida" request is queued. It names route 101 and sends
                         ' the farm's code as codigo_cisterna along with the pickup's values.
                         Assert.Contains("&codigo_ruta=101&", CStr(Terminal.Outbox("recogida").Single()("variables")))
                         Assert.Contains("&litros=1250.5&muestra=1&codigo_cisterna=ES270010001&temperatura=4.2&id_incidencia=1&cisternas=1,3&", CStr(Terminal.Outbox("recogida").Single()("variables")))
                         Assert.False(detalle.Visible)
                         Assert.True(recogidas.Visible)
                         ' After the save the pickups screen returns, and the saved farm becomes
                         ' the list's last line in place of "Sin recogidas hechas.".
                         Assert.Equal("[5001] GANADERIA CASA VELLA", Terminal.ListTexts(recogidas).Last())

                         ' Reopening the saved pickup refills the litres, the ticked tank 3 and
                         ' the sample box from the stored row.
                         Terminal.Tap(recogidas, "[5001] GANADERIA CASA VELLA")
                         Assert.Equal("1250.5", detalle.txtLitros.Text)
                         Assert.True(detalle.chkDeposito3.Checked)
                         Assert.True(detalle.chkMuestra.Checked)

                         ' Saved again without a sample, it opens with the box unticked.
                         detalle.chkMuestra.Checked = False
                         ' Saving with the sample box unticked updates the same row to muestra
                         ' "0", and the next reopening shows the box unticked.
                         detalle.btnGuardar.PerformClick()
                         Assert.Equal("0", Terminal.Query("select muestra from recogidas where codigo_ganadero='5001'").Rows(0)(0))
                         Terminal.Tap(recogidas, "[5001] GANADERIA CASA VELLA")
                         Assert.False(detalle.chkMuestra.Checked)
                     End Sub)
    End Sub

    <Fact>
    Public Sub APickupNeedsValidLitresAValidTemperatureIfAnyAndATankUnlessItHasAnIncidence()
        Terminal.Run(Sub()
                         Dim recogidas As frmRecogidas = Terminal.OpenRoute("RUTA NORTE")

                         ' Checks run in order: empty litres, more than two decimals, a bad
                         ' temperature, then no tank. A comma decimal such as "12,34" passes the
                         ' litres check.
                         Terminal.SavePickup(recogidas, "[5001] GANADERIA CASA VELLA", "", "", 1)
                         Assert.Contains("El dato de los litros está vacio", Terminal.Messages.Last())
                         Terminal.SavePickup(recogidas, "[5001] GANADERIA CASA VELLA", "12.345", "", 1)
                         Assert.Contains("El dato de los litros es incorrecto", Terminal.Messages.Last())
                         Terminal.SavePickup(recogidas, "[5001] GANADERIA CASA VELLA", "12,34", "4,x", 1)
                         Assert.Contains("El dato de temperatura es incorrecto", Terminal.Messages.Last())
                         Terminal.SavePickup(recogidas, "[5001] GANADERIA CASA VELLA", "12,34", "")
                         Assert.Contains("Es obligatorio seleccionar al menos un deposito.", Terminal.Messages.Last())
                         ' Counting only rows with estado not 0 shows that none of the refused
                         ' attempts saved anything.
                         Assert.Equal(0, Terminal.Query("select * from recogidas where estado<>0").Rows.Count)

                         Dim detalle As frmRecogidaDetalle = frmRecogidaDetalle.GetInstance
                         ' Choosing the second incidence (id 2, "Leche no apta") lets the save go
                         ' through with no tank ticked, and it is queued with id_incidencia=2.
                         detalle.cbIncidencias.SelectedIndex = 1
                         detalle.btnGuardar.PerformClick()
                         Assert.Equal("Leche no apta", Terminal.Query("select incidencia from recogidas where codigo_ganadero='5001'").Rows(0)(0))
                         Assert.Contains("&id_incidencia=2&", CStr(Terminal.Outbox("recogida").Single()("variables")))
                     End Sub)
    End Sub

    <Fact>
    Public Sub SavingTheLastPendingPickupOfARouteGoesBackToTheRoutes()
        Terminal.Run(Sub()
                         Dim recogidas As frmRecogidas = Terminal.OpenRoute("RUTA SUR")

                         ' Saving 5003, which this test treats as the last pending pickup of RUTA
                         ' SUR, returns to the routes screen rather than the pickups list.
                         Terminal.SavePickup(recogidas, "[5003] GANADERIA A RIBEIRA", "900", "", 2)

                         Assert.True(frmRutas.GetInstance.Visible)
                         Assert.False(frmRecogidaDetalle.GetInstance.Visible)
                     End Sub)
    End Sub

    <Fact>
    Public Sub SaveAndPrintPrintsTheReceiptTwiceFiveSecondsApartThenGoesBack()
        Terminal.Run(Sub()
                         Dim recogidas As frmRecogidas = Terminal.OpenRoute("RUTA NORTE")
                         Dim detalle As frmRecogidaDetalle = Terminal.FillPickup(recogidas, "[5001] GANADERIA CASA VELLA", "1250.5", "4.2", 1, 3)
                         ' The sample code typed here appears on the receipt's CODIGO DE MUESTRA
                         ' line.
                         detalle.txtCodMuestra.Text = "M-77"

                         detalle.btnImprimir.PerformClick()

                         ' The receipt prints decimals with commas ("1250,5", "4,2") even though
                         ' they were typed with dots, and shows S for a sample. Lines are
                         ' separated by vbLf.
                         Dim receipt As String = Terminal.Printed()
                         Assert.Contains("A continuación se imprimira el comprobante.", Terminal.Messages.Last())
                         Assert.Contains("RUTA NUM.: R101 FECHA: " & DateTime.Now.ToString("dd/MM/yyyy"), receipt)
                         Assert.Contains("MATRICULA: 1234ABC CISTERNA: R-5678 DEPSTS.: 1,3", receipt)
                         Assert.Contains(" 5001 GANADERIA CASA VELLA" & vbLf & " NIF/CIF: 12345678Z SIMOGAN: ES270010001" & vbLf & " CODIGO DE MUESTRA: M-77", receipt)
                         Assert.Contains("1250,5    4,2            S", receipt)
                         ' Right after the first copy the detail is still open; the second copy is
                         ' still to come.
                         Assert.True(detalle.Visible)

                         Dim started As DateTime = DateTime.Now
                         ' Pumps until the detail hides. That must take 4 to 10 seconds, and by
                         ' then exactly two identical copies have been printed.
                         Terminal.PumpUntil(Function() Not detalle.Visible)
                         Assert.InRange((DateTime.Now - started).TotalSeconds, 4, 10)
                         Assert.Equal(receipt & receipt, Terminal.Printed())
                         Assert.True(recogidas.Visible)
                     End Sub)
    End Sub

    <Fact>
    Public Sub WhenThePrinterFailsThePickupIsSavedAndTheDriverStaysToRetry()
        Terminal.Run(Sub()
                         ' A directory with the printer file's name makes the print fail. The
                         ' pickup is still stored with 800 litres and the detail stays open for a
                         ' retry.
                         Directory.CreateDirectory("PR2Bt_37COL.txt")
                         Dim recogidas As frmRecogidas = Terminal.OpenRoute("RUTA NORTE")
                         Dim detalle As frmRecogidaDetalle = Terminal.FillPickup(recogidas, "[5001] GANADERIA CASA VELLA", "800", "", 2)

                         detalle.btnImprimir.PerformClick()

                         Assert.Contains("Ha ocurrido un error al intentar imprimir el comprobante.", Terminal.Messages.Last())
                         Assert.True(detalle.Visible)
                         Assert.Equal("800", Terminal.Query("select litros from recogidas where codigo_ganadero='5001'").Rows(0)(0))
                     End Sub)
    End Sub

    <Fact>
    Public Sub APickupOutsideTheMainRouteIsOnlySavedWithItsReceiptUnderItsOwnPrintCodeAndIsNotQueued()
        Terminal.Run(Sub()
                         Dim recogidas As frmRecogidas = Terminal.OpenRoute("RECOGIDAS FUERA DE RUTA")
                         Dim detalle As frmRecogidaDetalle = Terminal.FillPickup(recogidas, "[5009] GANADERIA O CASTRO", "300", "", 4)
                         ' For pickups outside a route the Save button is hidden, so only printing
                         ' saves.
                         Assert.False(detalle.btnGuardar.Visible)

                         detalle.btnImprimir.PerformClick()

                         ' The receipt shows route R109 instead of R101. The pickup is stored, but
                         ' no "recogida" request is queued.
                         Assert.Contains("RUTA NUM.: R109 ", Terminal.Printed())
                         Assert.Equal("300", Terminal.Query("select litros from recogidas where codigo_ganadero='5009'").Rows(0)(0))
                         Assert.Empty(Terminal.Outbox("recogida"))
                     End Sub)
    End Sub

    <Fact>
    Public Sub EmptyReceiptsArePrintedTwiceForEachPickupOfTheRoute()
        Terminal.Run(Sub()
                         Dim recogidas As frmRecogidas = Terminal.OpenRoute("RUTA NORTE")

                         Terminal.Menu(recogidas, "Imprimir Recogias Vacías")

                         ' The printout is split into pages at form feeds, keeping only pages
                         ' containing "COMPROBANTE". Six pages means two for each of the three
                         ' pickups of RUTA NORTE.
                         Dim receipts As String() = Terminal.Printed().Split({vbFormFeed}, StringSplitOptions.RemoveEmptyEntries).Where(Function(p) p.Contains("COMPROBANTE")).ToArray()
                         Assert.Equal(6, receipts.Length)
                         Assert.Equal(2, receipts.Count(Function(p) p.Contains(" 5001 GANADERIA CASA VELLA") AndAlso p.Contains("SIMOGAN: ES270010001")))
                         Assert.All(receipts, Sub(p) Assert.Contains("RUTA NUM.: R101 FECHA:", p))
                         ' Every page carries the route and date, and its column header is
                         ' followed by an empty line, because no litres, temperature or sample are
                         ' filled in.
                         Assert.All(receipts, Sub(p) Assert.Contains("LITROS    TEMPERATURA    MUESTRA" & vbLf & vbLf, p))
                     End Sub)
    End Sub
End Class
