Imports System.Collections.Concurrent
Imports System.Data.SqlServerCe
Imports System.Threading

''' <summary>
''' Runs the program as a driver would use it: every test body runs on one UI thread, from a fresh
''' database and working folder, against the service stand-in on a free local port. Message boxes
''' are answered from Answers (OK when it is empty) and their texts kept in Messages.
''' </summary>
Public NotInheritable Class Terminal
    ''' <summary>
    ''' Actions that Run adds are consumed in order by UiLoop, so every test body and every form
    ''' runs on that one thread.
    ''' </summary>
    Private Shared ReadOnly work As New BlockingCollection(Of Action)
    Public Shared ReadOnly Messages As New List(Of String)
    Public Shared ReadOnly Answers As New Queue(Of DialogResult)
    ''' <summary>
    ''' The process id in the folder name keeps concurrent test processes from sharing files.
    ''' </summary>
    Public Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "dortetro-tests-" & Process.GetCurrentProcess().Id)
    Public Shared ReadOnly ServiceData As String = Path.Combine(Folder, "datos.xml")
    Public Shared ReadOnly ServiceLog As String = Path.Combine(Folder, "peticiones.log")
    Private Shared ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Finds a free port by binding port 0 and releasing it, then starts the service with mono,
    ''' passing the port and the data and log paths. The environment variables point the program's
    ''' URLs at that port.
    ''' </summary>
    Shared Sub New()
        Directory.CreateDirectory(Folder)
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Dim service As Process = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" ""{3}""", Path.Combine(Here, "service.exe"), port, ServiceData, ServiceLog)) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() service.Kill()
        ' Blocks until the service writes its first output line, before any test can send a
        ' request.
        service.StandardOutput.ReadLine()
        Environment.SetEnvironmentVariable("DORTETRO_URL", "http://127.0.0.1:" & port & "/mobile/act.v3.php")
        Environment.SetEnvironmentVariable("DORTETRO_URL_BACKUP", "http://127.0.0.1:" & port & "/backup/act.v3.php")
        Environment.SetEnvironmentVariable("DEVICE_SERIAL_NUMBER", "352000000000001")
        ' The thread is a background thread, so it does not keep the process alive. STA is set
        ' because Windows Forms needs it.
        Dim ui As New Thread(AddressOf UiLoop) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
    End Sub

    Private Shared Sub UiLoop()
        ' This Forms timer ticks only while the UI thread pumps messages, in DoEvents or inside a
        ' modal dialog's loop. That is how dialogs get answered every 50 ms.
        Dim dialogs As New System.Windows.Forms.Timer With {.Interval = 50, .Enabled = True}
        AddHandler dialogs.Tick, AddressOf AnswerDialog
        For Each action As Action In work.GetConsumingEnumerable()
            action()
        Next
    End Sub

    ''' <summary>
    ''' Answers at most one dialog per tick: the first visible SenseMessageBox without a result. Its
    ''' label texts are joined by spaces into Messages, and setting DialogResult closes the modal
    ''' dialog.
    ''' </summary>
    Private Shared Sub AnswerDialog(ByVal sender As Object, ByVal e As EventArgs)
        For Each form As Form In Application.OpenForms
            If form.Name = "SenseMessageBox" AndAlso form.Visible AndAlso form.DialogResult = DialogResult.None Then
                Messages.Add(String.Join(" ", From c As Control In form.Controls Where TypeOf c Is Label Select c.Text))
                form.DialogResult = If(Answers.Count > 0, Answers.Dequeue(), DialogResult.OK)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>Runs a test body on the UI thread, after a fresh start, and hands back its failure.</summary>
    Public Shared Sub Run(ByVal body As Action)
        ' The exception is captured on the UI thread and rethrown on the test's thread with its
        ' original stack trace, so the framework reports the body's own failure.
        Dim failure As Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
        Using done As New ManualResetEventSlim()
            work.Add(Sub()
                         Try
                             Reset()
                             body()
                         Catch ex As Exception
                             failure = Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)
                         Finally
                             done.Set()
                         End Try
                     End Sub)
            ' The caller waits until Reset and the body have finished or failed.
            done.Wait()
        End Using
        If failure IsNot Nothing Then failure.Throw()
    End Sub

    Private Shared Sub Reset()
        If Not frmRutas.IsNothing AndAlso frmRutas.GetInstance.tmrTickerEnvio IsNot Nothing Then
            ' Lets a sending still under way finish, so that it can't reach the next test's database;
            ' its end turns the timer on again.
            frmRutas.GetInstance.tmrTickerEnvio.Enabled = False
            ' Counts consecutive polls with no active semaforo row and stops after ten such polls
            ' (about 300 ms of quiet) or after 15 seconds.
            Dim limit As DateTime = DateTime.Now.AddSeconds(15)
            Dim idle As Integer = 0
            While idle < 10 AndAlso DateTime.Now < limit
                idle = If(Query("select * from semaforo where activo=1").Rows.Count = 0, idle + 1, 0)
                Application.DoEvents()
                Thread.Sleep(30)
            End While
            frmRutas.GetInstance.tmrTickerEnvio.Enabled = False
        End If
        If Not frmBandejaSalida.IsNothing AndAlso frmBandejaSalida.GetInstance.tmrTickerEnvioBandeja IsNot Nothing Then frmBandejaSalida.GetInstance.tmrTickerEnvioBandeja.Enabled = False
        If Not frmRecogidaDetalle.IsNothing AndAlso frmRecogidaDetalle.GetInstance.tmrTickerImprimir IsNot Nothing Then frmRecogidaDetalle.GetInstance.tmrTickerImprimir.Enabled = False
        ' Kills the forms so that the next GetInstance builds new ones. DoEvents then lets their
        ' closing messages run before the loaded flags are cleared.
        frmTrasvase.KillInstance()
        frmBandejaSalida.KillInstance()
        frmInformeRuta.KillInstance()
        frmRecogidaDetalle.KillInstance()
        frmRecogidas.KillInstance()
        frmRutas.KillInstance()
        frmInicio.KillInstance()
        Application.DoEvents()
        formInicioCargado = False
        formRutasCargado = False
        formRecogidasCargado = False
        formRecogidasDetalleCargado = False
        formTrasvaseCargado = False
        formInformeCargado = False
        formBandejaSalidaCargado = False
        ' Restores the default interval that some tests lower to 1.
        intervaloEnvio = 30
        Messages.Clear()
        Answers.Clear()
        ' A fresh copy of the service data overwrites the changes made by the previous test.
        ' Deleting the log leaves only this test's requests in it.
        File.Copy(Path.Combine(Here, "datos.xml"), ServiceData, True)
        File.Delete(ServiceLog)
        ' Each test gets a new working folder, so files written to the current directory, such as
        ' the printer file, start absent.
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Folder, Guid.NewGuid().ToString())).FullName
        ' Deletes the database file next to the tests. The dorteTro.sql script is then run through
        ' connectionString to rebuild the schema and data.
        File.Delete(Path.Combine(Here, "dorteTro.sdf"))
        Execute(File.ReadAllText(Path.Combine(Here, "dorteTro.sql")))
    End Sub

    Public Shared Sub Execute(ByVal sql As String)
        Dim con As New SqlCeConnection(connectionString)
        con.Open()
        Call New SqlCeCommand(sql, con).ExecuteNonQuery()
        con.Close()
    End Sub

    Public Shared Function Query(ByVal sql As String) As DataTable
        Dim ds As New DataSet
        ' Fill opens the closed connection itself and closes it again, so no connection is left
        ' open.
        Call New SqlCeDataAdapter(sql, New SqlCeConnection(connectionString)).Fill(ds, "t")
        Return ds.Tables("t")
    End Function

    ''' <summary>The queued outbox rows whose action is accion, in order.</summary>
    Public Shared Function Outbox(ByVal accion As String) As DataRow()
        ' Requires "&" right after the action name, so one action does not match a longer one that
        ' begins with it.
        Return Query("select * from bandeja_salida where variables like '?accion=" & accion & "&%' order by id").Select()
    End Function

    Public Shared Function Printed() As String
        ' The file lives in the per-test working folder. An empty string means nothing was printed
        ' in this test.
        Dim printer As String = Path.Combine(Environment.CurrentDirectory, "PR2Bt_37COL.txt")
        Return If(File.Exists(printer), File.ReadAllText(printer), "")
    End Function

    Public Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        ' Searches nested controls and takes the first match. A missing name throws on the index.
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Picks a menu entry of the form by its text, as a driver does.</summary>
    Public Shared Sub Menu(ByVal form As Form, ByVal text As String)
        ' Walks the menu tree with a stack, pushing each item so that its submenus are searched
        ' too. The first item whose text matches is clicked; otherwise an ArgumentException is
        ' thrown.
        Dim pending As New Stack(Of Menu)({form.Menu})
        While pending.Count > 0
            For Each item As MenuItem In pending.Pop().MenuItems
                If item.Text = text Then
                    item.PerformClick()
                    Exit Sub
                End If
                pending.Push(item)
            Next
        End While
        Throw New ArgumentException("No menu entry " & text)
    End Sub

    ''' <summary>The texts of a form's list, dividers included, in list order.</summary>
    Public Shared Function ListTexts(ByVal form As Form) As String()
        Dim list As Control = form.Controls.Find("senseListCtrl", True)(0)
        ' Sorting by Top gives the on-screen order rather than the order of the controls
        ' collection.
        Return (From row As Control In list.Controls Order By row.Top Select row.Text).ToArray()
    End Function

    ''' <summary>Taps the list row of the form that shows text.</summary>
    Public Shared Sub Tap(ByVal form As Form, ByVal text As String, Optional ByVal occurrence As Integer = 0)
        Dim list As Control = form.Controls.Find("senseListCtrl", True)(0)
        ' occurrence picks among rows with the same text, counted from the top. A value of 0 takes
        ' the topmost.
        Dim rows = (From row As Control In list.Controls Where row.Text = text Order By row.Top Select CType(row, Button)).ToArray()
        rows(occurrence).PerformClick()
    End Sub

    ''' <summary>Lets the forms' timers and the outbox's answers run until condition holds.</summary>
    Public Shared Sub PumpUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20)
        ' Polls every 20 ms, with DoEvents letting the timers and the dialog answerer run. The
        ' final assert checks once more, so a condition that becomes true at the deadline still
        ' passes.
        Dim limit As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not condition() AndAlso DateTime.Now < limit
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Assert.True(condition(), "timed out")
    End Sub

    ''' <summary>Starts the program and logs in through the login screen.</summary>
    Public Shared Function LogIn(ByVal user As String, ByVal password As String) As frmInicio
        Dim inicio As frmInicio = frmInicio.GetInstance
        inicio.Show()
        Find(Of TextBox)(inicio, "txtLogin").Text = user
        Find(Of TextBox)(inicio, "txtPass").Text = password
        ' Clicks the login button after filling in both fields.
        inicio.btnEntrar.PerformClick()
        Return inicio
    End Function

    ''' <summary>Logs in and opens the pickups of a route from the routes screen.</summary>
    Public Shared Function OpenRoute(ByVal route As String) As frmRecogidas
        LogIn("juan", "1234")
        Tap(frmRutas.GetInstance, route)
        Return frmRecogidas.GetInstance
    End Function

    ''' <summary>Opens a pickup of the pickups screen and fills it in.</summary>
    Public Shared Function FillPickup(ByVal recogidas As frmRecogidas, ByVal farm As String, ByVal litros As String, ByVal temperatura As String, ByVal ParamArray tanks As Integer()) As frmRecogidaDetalle
        Tap(recogidas, farm)
        Dim detalle As frmRecogidaDetalle = frmRecogidaDetalle.GetInstance
        detalle.txtLitros.Text = litros
        detalle.txtTemperatura.Text = temperatura
        ' Each tank number checks the box with that number, so tank 1 checks chkDeposito1.
        For Each tank As Integer In tanks
            Find(Of CheckBox)(detalle, "chkDeposito" & tank).Checked = True
        Next
        Return detalle
    End Function

    ''' <summary>Opens a pickup, fills it in and saves it with "Guardar".</summary>
    Public Shared Function SavePickup(ByVal recogidas As frmRecogidas, ByVal farm As String, ByVal litros As String, ByVal temperatura As String, ByVal ParamArray tanks As Integer()) As frmRecogidaDetalle
        Dim detalle As frmRecogidaDetalle = FillPickup(recogidas, farm, litros, temperatura, tanks)
        detalle.btnGuardar.PerformClick()
        Return detalle
    End Function
End Class
