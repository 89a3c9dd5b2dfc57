' Lists the routes assigned to the current driver, opens a route's pickups when one is tapped, and
' hosts the menu that leads to the other screens. A timer drains the local outbox table
' bandeja_salida one unsent row at a time. Each tick takes the single row of table semaforo as a
' lock, and enviarDatos sends the oldest row as an HTTP GET. The response callback then marks the
' row sent, releases the lock and asks for the next row until none are left. The callback and its
' follow-up calls run off the UI thread and reach the screen only through Me.Invoke into
' AccesoUBandejaSalida. The form is a per-process singleton reached through GetInstance, and the
' selected route travels to other screens through Variables.
Imports System.Threading
Imports System.ComponentModel
Imports BribeRia.SenseSDK
Imports BribeRia.SenseSDK.DrawingCE
Imports System.IO
Imports System.Reflection
Imports System.Data.SqlServerCe
Imports System.Xml
Imports Microsoft.WindowsCE.Forms

''' <summary>
''' Singleton route screen. Other screens reach it through GetInstance rather than New. Callers
''' check Variables.formRutasCargado to decide whether to call cargaRutas before Show, because Load
''' runs only on the first Show of an instance.
''' </summary>
Public Class frmRutas
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' The SQL text, connection and command fields are shared by every UI-thread method here. The
    ''' methods that run on other threads declare locals of the same names instead.
    ''' </summary>
    Private sql As String
    Public cn As SqlCeConnection
    Public cm As SqlCeCommand
    ''' <summary>
    ''' Adapters and data sets are built for one query and set to Nothing afterwards; only the
    ''' resulting tables are kept.
    ''' </summary>
    Private daRutas As SqlCeDataAdapter
    Private dsRutas As DataSet
    Private daEnvios As SqlCeDataAdapter
    Private dsEnvios As DataSet
    ''' <summary>
    ''' Routes of the current driver in list order. A divider item comes first in the list, so row i
    ''' backs the route item that follows the divider i positions later.
    ''' </summary>
    Public dtRutas As DataTable
    ''' <summary>
    ''' Unsent outbox rows read in respCallbackEnvioBandejaSalida. It is replaced on every reply
    ''' that is neither OK nor KO.
    ''' </summary>
    Public dtEnvios As DataTable

    ''' <summary>
    ''' The single live instance, or Nothing before first use and after KillInstance.
    ''' </summary>
    Private Shared _ObjSingleton As frmRutas = Nothing
    Private Shared _Mutex As System.Threading.Mutex = Nothing

    ''' <summary>
    ''' These WithEvents references to the other singleton screens let the Handles clauses below
    ''' react when those screens report being closed. _ObjFormRutas is this class's own singleton,
    ''' used when a data update reloads the list.
    ''' </summary>
    Private WithEvents _ObjFormRutas As frmRutas
    Private WithEvents _ObjFormTrasvase As frmTrasvase
    Private WithEvents _ObjFormIniciarRuta As frmIniciarRuta
    Private WithEvents _ObjFormRecogidas As frmRecogidas
    Private WithEvents _ObjFormRecogidaDetalle As frmRecogidaDetalle
    Private WithEvents _ObjFormInformeRuta As frmInformeRuta
    Private WithEvents _ObjFormInicio As frmInicio
    Private WithEvents _ObjFormBandejaSalida As frmBandejaSalida
    ''' <summary>
    ''' Drives the outbox send loop; Load sets its interval from Variables.intervaloEnvio.
    ''' </summary>
    Public WithEvents tmrTickerEnvio As System.Windows.Forms.Timer = Nothing
    Public WithEvents tmrTickerModal As System.Windows.Forms.Timer = Nothing

    ''' <summary>
    ''' Same event name as the one declared by the child screens whose close handlers follow.
    ''' </summary>
    Public Event FormularioSingletonCerradoPorElUsuario(ByVal sender As Object, ByVal ev As System.EventArgs)

    ''' <summary>
    ''' True both before creation and once the form is disposed. After the user closes the form,
    ''' GetInstance therefore builds a fresh one instead of returning a dead form.
    ''' </summary>
    Public Shared ReadOnly Property IsNothing() As Boolean
        Get
            Dim bRet As Boolean = False
            If _ObjSingleton Is Nothing OrElse _ObjSingleton.IsDisposed Then bRet = True
            Return bRet
        End Get
    End Property

    ''' <summary>
    ''' Checks IsNothing twice, outside and inside the mutex wait, so a caller that waited does not
    ''' create a second instance. Any exception during creation is swallowed. Every call brings the
    ''' instance to the front before returning it.
    ''' </summary>
    Public Shared ReadOnly Property GetInstance() As frmRutas
        Get
            Try
                If IsNothing = True Then
                    If _Mutex Is Nothing Then _Mutex = New System.Threading.Mutex
                    _Mutex.WaitOne()
                    If IsNothing = True Then
                        _ObjSingleton = New frmRutas
                    End If
                    _Mutex.ReleaseMutex()
                    If Not _Mutex Is Nothing Then _Mutex = Nothing
                End If
            Catch ex As Exception
            End Try
            _ObjSingleton.BringToFront()
            Return _ObjSingleton
        End Get
    End Property

    ''' <summary>
    ''' Disposes the instance and clears the reference, so the next GetInstance creates a new form.
    ''' Any exception is passed on to the caller.
    ''' </summary>
    Public Shared Sub KillInstance()
        Try
            If Not _Mutex Is Nothing Then _Mutex = Nothing
            If Not _ObjSingleton Is Nothing Then
                If TypeOf _ObjSingleton Is IDisposable Then
                    DirectCast(_ObjSingleton, IDisposable).Dispose()
                End If
                _ObjSingleton = Nothing
            End If
        Catch exp As Exception
            Throw exp
        End Try
    End Sub

    ''' <summary>
    ''' Each of these handlers reloads the route list when the named screen is closed, so the list
    ''' reflects the database after work done on that screen.
    ''' </summary>
    Private Sub _ObjFormTrasvase_FormularioSingletonCerradoPorElUsuario(ByVal sender As Object, ByVal ev As System.EventArgs) Handles _ObjFormTrasvase.FormularioSingletonCerradoPorElUsuario
        Call cargaRutas()
    End Sub

    Private Sub _ObjFormIniciarRuta_FormularioSingletonCerradoPorElUsuario(ByVal sender As Object, ByVal ev As System.EventArgs) Handles _ObjFormIniciarRuta.FormularioSingletonCerradoPorElUsuario
        Call cargaRutas()
    End Sub

    Private Sub _ObjFormBandejaSalida_FormularioSingletonCerradoPorElUsuario(ByVal sender As Object, ByVal ev As System.EventArgs) Handles _ObjFormBandejaSalida.FormularioSingletonCerradoPorElUsuario
        Call cargaRutas()
    End Sub

    Private Sub _ObjFormInformeRuta_FormularioSingletonCerradoPorElUsuario(ByVal sender As Object, ByVal ev As System.EventArgs) Handles _ObjFormInformeRuta.FormularioSingletonCerradoPorElUsuario
        Call cargaRutas()
    End Sub

    ''' <summary>
    ''' Decides between the _big and _small image resources used for list thumbnails.
    ''' </summary>
    Private Function _isVGA() As Boolean
        Return Resolution.ScreenIsVGA
    End Function

    ''' <summary>
    ''' GetBuffer can be longer than the data it holds, so ms.Length, not the buffer size, tells the
    ''' imaging factory how many bytes are valid.
    ''' </summary>
    Private Function _getIImageFromResource(ByVal resource As String) As Microsoft.Drawing.IImage
        Dim rtrnImg As Microsoft.Drawing.IImage = Nothing
        ' Resources are "dortetro.<name>.png" embedded in this assembly. Any failure
        ' to create the image leaves the result as Nothing.
        Using ms As System.IO.MemoryStream = CType(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("dortetro." & resource & ".png"), System.IO.MemoryStream)
            Try
                Microsoft.Drawing.ImagingFactory.GetImaging().CreateImageFromBuffer(ms.GetBuffer(), Convert.ToUInt32(ms.Length), Microsoft.Drawing.BufferDisposalFlag.BufferDisposalFlagNone, rtrnImg)
            Catch ex As Exception
            End Try
        End Using
        Return rtrnImg
    End Function

    ''' <summary>
    ''' Runs once per instance: it flags the form as loaded, starts the send timer and fills the
    ''' list.
    ''' </summary>
    Private Sub frmRutas_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Variables.formRutasCargado = True
        'Configuramos el timer de envio de datos
        tmrTickerEnvio = New System.Windows.Forms.Timer
        ' The interval is in milliseconds and intervaloEnvio in seconds. A value of 30 gives 30000
        ' ms, one send attempt every 30 seconds.
        tmrTickerEnvio.Interval = Variables.intervaloEnvio * 1000
        tmrTickerEnvio.Enabled = True

        Call cargaRutas()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the database. It first clears the selected-route values in Variables,
    ''' so no route is selected until one is tapped. It then reads the driver's routes, writes the
    ''' header and adds one item per route. It is public because other code calls it after an update
    ''' or before showing this form again.
    ''' </summary>
    Public Sub cargaRutas()
        Variables.codigo_ruta = ""
        Variables.nombre_ruta = ""
        Variables.estado_ruta = 0
        Variables.codigo_impr_ruta = ""

        'Reseteamos el estado del teclado para que al cargar la siguiente pantalla los datos se puedan teclear libremente
        If Not tecladoNumericoIntermec.CN50KeyboardPlane.GetCurrentPlane() = tecladoNumericoIntermec.CN50KeyboardPlane.KeyBoardPlanes.Normal Then
            tecladoNumericoIntermec.CN50KeyboardPlane.KeyBoardPlane = tecladoNumericoIntermec.CN50KeyboardPlane.KeyBoardPlanes.Normal
        End If

        ' The connection is open only for the query and is closed on both the success and the
        ' error path; on error the list is still drawn below.
        cn = New SqlCeConnection(Variables.connectionString)
        dsRutas = New DataSet()
        Try
            cn.Open()
            ' Returns only routes linked to Variables.id_conductor in rutas_x_conductor. Ordering
            ' by estado puts state 0 before 1 before 2, with names sorted alphabetically within
            ' each state.
            sql = "select rutas.* from rutas inner join rutas_x_conductor on rutas.codigo=rutas_x_conductor.codigo_ruta where rutas_x_conductor.id_conductor=@id_conductor order by estado asc, nombre asc"
            daRutas = New SqlCeDataAdapter(sql, cn)
            daRutas.SelectCommand.Parameters.AddWithValue("@id_conductor", Variables.id_conductor)
            daRutas.Fill(dsRutas, "rutas")
            daRutas = Nothing
            If Not cn Is Nothing Then
                If Not cn.State = ConnectionState.Closed Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        Catch exp As System.Exception
            If Not cn Is Nothing Then
                If Not cn.State = ConnectionState.Closed Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        End Try

        ' A failed query leaves no table, and the list is then built from an empty one.
        dtRutas = If(dsRutas.Tables("rutas"), New DataTable)
        dsRutas = Nothing

        ' Clear followed by BeginUpdate/EndUpdate rebuilds the list in one pass, so repeated calls
        ' to cargaRutas do not stack duplicate items.
        Me.senseListCtrl.Clear()
        Me.senseListCtrl.BeginUpdate()

        Me.senseHeaderCtrl.Text = "Rutas"
        ' modo_app = 1 appends " (B)", giving the title "Rutas (B)".
        If (Variables.modo_app = 1) Then
            Me.senseHeaderCtrl.Text = Me.senseHeaderCtrl.Text & " (B)"
        End If

        ' The divider shows the driver name on the left and the truck plate in brackets on the
        ' right, padded against len_cabecera. The +2 counts the brackets. With a 10-letter name
        ' and a 7-character plate, total_length is 19 and poner_espacios is asked for len_cabecera
        ' - 20.
        Dim infoConductor As String = String.Empty
        Dim length_nombre_conductor As Integer = Variables.nombre_conductor.Length
        Dim length_matricula_camion As Integer = Variables.matricula_camion.Length + 2
        Dim total_length = length_nombre_conductor + length_matricula_camion
        Dim f As New funciones

        infoConductor = Variables.nombre_conductor & f.poner_espacios(0, len_cabecera - total_length - 1) & "[" & Variables.matricula_camion & "]"

        f = Nothing
        Me.senseListCtrl.AddItem(New SensePanelDividerItem("Divider01", infoConductor))

        ' Each image is loaded once per rebuild and shared by all items of that state. A missing
        ' resource gives a Nothing thumbnail.
        Dim imgRutaNoEmpezada As Microsoft.Drawing.IImage = Me._getIImageFromResource(IIf(Me._isVGA(), "rutaNoEmpezada_big", "rutaNoEmpezada_small"))
        Dim imgRutaEmpezada As Microsoft.Drawing.IImage = Me._getIImageFromResource(IIf(Me._isVGA(), "rutaEmpezada_big", "rutaEmpezada_small"))
        Dim imgRutaFinalizada As Microsoft.Drawing.IImage = Me._getIImageFromResource(IIf(Me._isVGA(), "rutaFinalizada_big", "rutaFinalizada_small"))

        Dim i As Integer

        ' Items are added in dtRutas order, which keeps list position and row index aligned for
        ' OnClickGeneric.
        If dtRutas.Rows.Count > 0 Then
            For i = 0 To dtRutas.Rows.Count - 1
                Dim li As New MyPanelItem1
                li.ButtonAnimation = True
                li.ShowSeparator = True
                ' Columns are read by position from rutas.*: index 5 holds the state and index 2
                ' the display name.
                Dim estado_ruta As String = CStr(dtRutas.Rows(i).Item(5))
                ' States 0 and 1 show the name as primary text and state 2 as secondary text, each
                ' with its own thumbnail. A row with any other state is still added, with no text,
                ' image or click handler, so the row-to-item alignment holds.
                If estado_ruta = "0" Then
                    li.Thumbnail = imgRutaNoEmpezada
                    li.PrimaryText = String.Format("{0}", CStr(dtRutas.Rows(i).Item(2)))
                    AddHandler li.OnClick, AddressOf OnClickGeneric
                ElseIf estado_ruta = "1" Then
                    li.Thumbnail = imgRutaEmpezada
                    li.PrimaryText = String.Format("{0}", CStr(dtRutas.Rows(i).Item(2)))
                    AddHandler li.OnClick, AddressOf OnClickGeneric
                ElseIf estado_ruta = "2" Then
                    li.Thumbnail = imgRutaFinalizada
                    li.SecondaryText = String.Format("{0}", CStr(dtRutas.Rows(i).Item(2)))
                    AddHandler li.OnClick, AddressOf OnClickGeneric
                End If

                Me.senseListCtrl.AddItem(li)
            Next
        Else
            ' With no routes a single text item is shown. It has no click handler, so it never
            ' reaches OnClickGeneric with an index outside dtRutas.
            Dim li As New MyPanelItem1
            li.PrimaryText = String.Format("{0}", "Sin rutas asignadas.")
            Me.senseListCtrl.AddItem(li)
        End If

        Me.senseListCtrl.EndUpdate()

    End Sub

    ''' <summary>
    ''' Stores the tapped route's code, name, state and print code in Variables, then shows the
    ''' pickups screen, which reads them from there.
    ''' </summary>
    Private Sub OnClickGeneric(ByVal Sender As Object)
        Dim pos As Integer
        ' Subtracting one skips the divider that cargaRutas adds before the routes, so the item
        ' right after the divider maps to dtRutas row 0.
        pos = CType(Sender, MyPanelItem1).Index - 1
        ' Columns are read by name here, unlike the positional reads in cargaRutas.
        Variables.codigo_ruta = CStr(dtRutas.Rows(pos).Item("codigo"))
        Variables.nombre_ruta = CStr(dtRutas.Rows(pos).Item("nombre"))
        Variables.estado_ruta = CStr(dtRutas.Rows(pos).Item("estado"))
        Variables.codigo_impr_ruta = CStr(dtRutas.Rows(pos).Item("codigo_impr"))
        _ObjFormRecogidas = frmRecogidas.GetInstance
        ' Load runs only on first show, so an already loaded pickups screen is told to reload for
        ' the new route before Show.
        If Variables.formRecogidasCargado Then
            _ObjFormRecogidas.cargar_recogidas()
        End If
        _ObjFormRecogidas.Show()
    End Sub


    ''' <summary>
    ''' The list items are dropped on Closing, and the control itself is disposed on Closed.
    ''' </summary>
    Private Sub frmRutas_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Me.senseListCtrl.Clear()
    End Sub


    Private Sub frmRutas_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' A closed form sends no more; a new instance starts its own timer on Load.
        tmrTickerEnvio.Enabled = False
        Me.senseListCtrl.Dispose()
    End Sub


    Private Sub tmrTickerEnvio_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrTickerEnvio.Tick
        'Intentamos enviar las incorporaciones de recogidas en el backoffice
        Call tmrTickerEnvioAuxiliar()
    End Sub

    ''' <summary>
    ''' One send attempt on the UI thread. It treats the single semaforo row as a lock: activo=1
    ''' with a fecha time means a send is in flight. It takes the lock when it is free or stale,
    ''' then sends the oldest unsent outbox row. When nothing is queued, it releases the lock at
    ''' once.
    ''' </summary>
    Private Sub tmrTickerEnvioAuxiliar()
        'Abrimos la conexion a la BBDD
        cn = New SqlCeConnection(Variables.connectionString)
        ' The value stays -1 when semaforo has no row, and that case is handled like a free lock.
        Dim estado_semaforo_en_bbdd As Integer = -1
        Dim dataReader As SqlCeDataReader = Nothing
        Dim fecha_activado As String = String.Empty
        Dim fecha_activado_convertida As DateTime
        Dim fecha_actual As DateTime = DateTime.Now
        ' Stays True when the lock is not taken by this call; nothing is then sent on this tick.
        Dim semaforo_ok As Boolean = True

        cn.Open()
        cm = New SqlCeCommand
        cm.Connection = cn

        Try
            'primero tenemos que ver si la bandeja de salida esta activa
            sql = "select activo,fecha from semaforo"
            cm.CommandText = sql
            dataReader = cm.ExecuteReader()
            ' Only the first row is read; the table is treated as holding one lock row.
            If dataReader.Read Then
                estado_semaforo_en_bbdd = Convert.ToInt32(dataReader("activo"))
                fecha_activado = dataReader("fecha")
            End If

            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End If

            ' There are four outcomes. A lock whose time is older than intervaloSemaforo seconds
            ' is taken over. A lock with a fresh time is left alone. A lock with no time gets the
            ' current time stamped, but nothing is sent this tick. Anything else (0, or no row) is
            ' taken and a send follows.
            If estado_semaforo_en_bbdd = 1 Then
                If Not fecha_activado = "" Then
                    fecha_activado_convertida = Convert.ToDateTime(fecha_activado)

                    ' The age is counted in whole seconds. Stamped at 10:00:00 and checked at
                    ' 10:03:00 gives 180, so with intervaloSemaforo 120 the lock counts as
                    ' abandoned and this tick takes it.
                    If DateDiff(DateInterval.Second, fecha_activado_convertida, fecha_actual) > Variables.intervaloSemaforo Then
                        semaforo_ok = False
                        'Como el semaforo lleva mas tiempo activo del permitido, podriamos entender que el proceso que lo activo se ha caido (App cerrada por el conductor)
                        sql = "update semaforo set activo=1, fecha='" & fecha_actual & "'"
                        ' The time is written as the current culture's DateTime text, which
                        ' Convert.ToDateTime above reads back on a later tick.
                        cm.CommandText = sql
                        cm.ExecuteNonQuery()
                    End If
                Else
                    sql = "update semaforo set activo=1, fecha='" & fecha_actual & "'"
                    cm.CommandText = sql
                    cm.ExecuteNonQuery()
                End If
            Else
                semaforo_ok = False
                sql = "update semaforo set activo=1, fecha='" & fecha_actual & "'"
                cm.CommandText = sql
                cm.ExecuteNonQuery()
            End If

            ' semaforo_ok False means this call now holds the lock and must either send or release
            ' it.
            If semaforo_ok = False Then
                'Obtenemos el primer elemento de la bandeja de salida
                sql = "select variables from bandeja_salida where enviado=0 order by id asc"
                cm.CommandText = sql
                ' Reads the oldest unsent row first, by id. Only its variables column, the query
                ' string for the service, is used.
                dataReader = cm.ExecuteReader()
                Dim datos_envio As String = String.Empty
                If dataReader.Read Then
                    datos_envio = dataReader("variables")
                End If

                If Not dataReader Is Nothing Then
                    If Not dataReader.IsClosed Then
                        dataReader.Close()
                    End If
                End If


                ' The connection is closed before sending because the response callback opens its
                ' own. The semaphore stays at activo=1 until the callback releases it.
                If Not datos_envio = "" Then
                    If Not cm Is Nothing Then
                        cm = Nothing
                    End If
                    If Not cn Is Nothing Then
                        If Not cn.State = ConnectionState.Closed Then
                            cn.Close()
                        End If
                        cn = Nothing
                    End If
                    ' Hands off to enviarDatos. From here on the lock is released by
                    ' respCallbackEnvioBandejaSalida, not by this method.
                    Call enviarDatos(datos_envio, 2)
                Else
                    ' The queue is empty, so the lock is released at once and the next tick can
                    ' take it.
                    sql = "update semaforo set activo=0, fecha=''"
                    cm.CommandText = sql
                    cm.ExecuteNonQuery()
                    tmrTickerEnvio.Enabled = True
                End If
            End If

            ' Shared cleanup for every path. The null checks cover the send path, which already
            ' closed the connection above.
            If Not cm Is Nothing Then
                cm = Nothing
            End If

            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
                dataReader = Nothing
            End If

            If Not cn Is Nothing Then
                If Not cn.State = ConnectionState.Closed Then
                    cn.Close()
                End If
                cn = Nothing
            End If

        Catch ex As Exception
            ' On any error the timer keeps running and the lock row stays as last written, so a
            ' lock stamped here is taken over only after intervaloSemaforo seconds.
            tmrTickerEnvio.Enabled = True
            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End If
            If Not cm Is Nothing Then
                cm = Nothing
            End If
            If Not cn Is Nothing Then
                If Not cn.State = ConnectionState.Closed Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same lock and send steps as the parameterless version; respCallbackEnvioBandejaSalida calls
    ''' it with True to send the next queued row right after a reply. When the lock is not taken by
    ''' this call, or the queue is empty, it ends by invoking AccesoUBandejaSalida with "OK" on the
    ''' UI thread, which only re-enables the timer.
    ''' </summary>
    Private Sub tmrTickerEnvioAuxiliar(ByVal envio_asincrono As Boolean)
        ' This runs off the UI thread, so it keeps its own connection, command and SQL text
        ' instead of the form's, which a tick on the UI thread may be using at the same time.
        Dim cn As SqlCeConnection, cm As SqlCeCommand, sql As String
        'Abrimos la conexion a la BBDD
        cn = New SqlCeConnection(Variables.connectionString)
        Dim estado_semaforo_en_bbdd As Integer = -1
        Dim dataReader As SqlCeDataReader = Nothing
        Dim fecha_activado As String = String.Empty
        Dim fecha_activado_convertida As DateTime
        Dim fecha_actual As DateTime = DateTime.Now
        Dim semaforo_ok As Boolean = True

        cn.Open()
        cm = New SqlCeCommand
        cm.Connection = cn

        Try
            'primero tenemos que ver si la bandeja de salida esta activa
            sql = "select activo,fecha from semaforo"
            cm.CommandText = sql
            dataReader = cm.ExecuteReader()
            If dataReader.Read Then
                estado_semaforo_en_bbdd = Convert.ToInt32(dataReader("activo"))
                fecha_activado = dataReader("fecha")
            End If

            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End If

            If estado_semaforo_en_bbdd = 1 Then
                If Not fecha_activado = "" Then
                    fecha_activado_convertida = Convert.ToDateTime(fecha_activado)

                    If DateDiff(DateInterval.Second, fecha_activado_convertida, fecha_actual) > Variables.intervaloSemaforo Then
                        semaforo_ok = False
                        'Como el semaforo lleva mas tiempo activo del permitido, podriamos entender que el proceso que lo activo se ha caido (App cerrada por el conductor)
                        sql = "update semaforo set activo=1, fecha='" & fecha_actual & "'"
                        cm.CommandText = sql
                        cm.ExecuteNonQuery()
                    End If
                Else
                    sql = "update semaforo set activo=1, fecha='" & fecha_actual & "'"
                    cm.CommandText = sql
                    cm.ExecuteNonQuery()
                End If
            Else
                semaforo_ok = False
                sql = "update semaforo set activo=1, fecha='" & fecha_actual & "'"
                cm.CommandText = sql
                cm.ExecuteNonQuery()
            End If

            If semaforo_ok = False Then
                'Obtenemos el primer elemento de la bandeja de salida
                sql = "select variables from bandeja_salida where enviado=0 order by id asc"
                cm.CommandText = sql
                dataReader = cm.ExecuteReader()
                Dim datos_envio As String = String.Empty
                If dataReader.Read Then
                    datos_envio = dataReader("variables")
                End If

                If Not dataReader Is Nothing Then
                    If Not dataReader.IsClosed Then
                        dataReader.Close()
                    End If
                    dataReader = Nothing
                End If


                If Not datos_envio = "" Then
                    If Not cm Is Nothing Then
                        cm = Nothing
                    End If
                    If Not cn Is Nothing Then
                        If Not cn.State = ConnectionState.Closed Then
                            cn.Close()
                        End If
                        cn = Nothing
                    End If
                    Call enviarDatos(datos_envio, 2)
                Else
                    sql = "update semaforo set activo=0, fecha=''"
                    cm.CommandText = sql
                    cm.ExecuteNonQuery()
                    If Not cm Is Nothing Then
                        cm = Nothing
                    End If
                    If Not cn Is Nothing Then
                        If Not cn.State = ConnectionState.Closed Then
                            cn.Close()
                        End If
                        cn = Nothing
                    End If
                    ' Me.Invoke runs the call on the UI thread and waits for it. The chain of
                    ' sends stops here until the next timer tick.
                    Me.Invoke(New Action(Of Object)(AddressOf AccesoUBandejaSalida), New Object() {"OK"})

                End If
            Else
                ' The lock was not taken by this call, so the connection is closed and control is
                ' handed back to the UI thread.
                If Not cm Is Nothing Then
                    cm = Nothing
                End If

                If Not dataReader Is Nothing Then
                    If Not dataReader.IsClosed Then
                        dataReader.Close()
                    End If
                    dataReader = Nothing
                End If

                If Not cn Is Nothing Then
                    If Not cn.State = ConnectionState.Closed Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If

                Me.Invoke(New Action(Of Object)(AddressOf AccesoUBandejaSalida), New Object() {"OK"})
            End If

        Catch ex As Exception
            tmrTickerEnvio.Enabled = True
            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End If
            If Not cm Is Nothing Then
                cm = Nothing
            End If
            If Not cn Is Nothing Then
                If Not cn.State = ConnectionState.Closed Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sends one outbox entry as an HTTP GET without waiting. The reply arrives in
    ''' respCallbackEnvioBandejaSalida on another thread.
    ''' </summary>
    Public Sub enviarDatos(ByVal peticion As String, ByVal tipo_respuesta As Integer)
        Try
            ' peticion is appended right after serviceUrl, so it carries its own leading query
            ' part, as in the "?accion=..." strings this form queues. The send time and the app
            ' version are added as extra parameters.
            Dim url As String = Variables.serviceUrl & peticion & "&fecha_envio=" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & "&v=" & Variables.version_app
            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(url)
            ' The request itself is passed as state so the callback can call EndGetResponse on it.
            ' Errors while creating or starting the request are swallowed, and the lock stays
            ' taken until it ages out.
            request.BeginGetResponse(AddressOf respCallbackEnvioBandejaSalida, request)
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles the service reply on a worker thread. Any answer other than KO marks the outbox row
    ''' named in the reply as sent, and every answer then releases the lock. OK and KO go straight
    ''' on to the next row. Other answers count the unsent rows left and either go on or, when none
    ''' are left, pass the answer to AccesoUBandejaSalida on the UI thread.
    ''' </summary>
    Private Sub respCallbackEnvioBandejaSalida(ByVal asynchronousResult As System.IAsyncResult)
        ' Off the UI thread, like tmrTickerEnvioAuxiliar(True): its own connection, command and SQL.
        Dim cn As SqlCeConnection = Nothing, cm As SqlCeCommand = Nothing, sql As String
        Dim response As System.Net.HttpWebResponse = Nothing
        Try
            ' AsyncState is the request that enviarDatos passed in.
            Dim request As System.Net.HttpWebRequest = asynchronousResult.AsyncState
            response = request.EndGetResponse(asynchronousResult)
            Dim stream As System.IO.Stream = response.GetResponseStream()
            Dim reader As New System.IO.StreamReader(stream)
            Dim respuesta As String = reader.ReadToEnd()
            Dim xDoc As New System.Xml.XmlDocument
            xDoc.LoadXml(respuesta)
            reader.Close()
            stream.Close()
            ' The reply is XML with datos/respuesta holding the answer word and
            ' datos/id_bandeja_salida naming the row. A missing respuesta node throws and ends in
            ' the outer Catch.
            Dim nodo As System.Xml.XmlNode = xDoc.SelectSingleNode("//datos/respuesta")
            Dim datoEnvioRespuesta As String = nodo.InnerText
            'Abrimos la conexion a la base de datos
            If cn Is Nothing Then cn = New SqlCeConnection(Variables.connectionString)
            If Not cn.State = ConnectionState.Open Then cn.Open()
            cm = New SqlCeCommand
            cm.Connection = cn
            If Not datoEnvioRespuesta = "KO" Then
                ' When the id is missing or not a number it stays 0, and the update below then
                ' targets id 0 instead of the row just sent.
                Dim id_bandeja_salida As Integer = 0
                Try
                    id_bandeja_salida = Convert.ToInt32(xDoc.SelectSingleNode("//datos/id_bandeja_salida").InnerText)
                Catch exp As System.Exception
                    id_bandeja_salida = 0
                End Try
                'Marcamos el envio como enviado
                sql = "update bandeja_salida set enviado=1 where id=" & id_bandeja_salida
                cm.CommandText = sql
                cm.ExecuteNonQuery()
                ' OK means the row was accepted. Other words, such as ACTUALIZACION or
                ' AUTENTICACION handled in AccesoUBandejaSalida, need the UI.
                If Not datoEnvioRespuesta = "OK" Then
                    Try
                        'Obtenemos todos los elementos de la bandeja de salida
                        sql = "select * from bandeja_salida where enviado=0 order by id asc"
                        ' The adapter uses the callback's own connection together with the form's
                        ' daEnvios, dsEnvios and dtEnvios fields.
                        daEnvios = New SqlCeDataAdapter(sql, cn)
                        Me.dsEnvios = New DataSet()
                        daEnvios.Fill(Me.dsEnvios, "elementos_bandeja_salida")
                        daEnvios = Nothing
                        Me.dtEnvios = Me.dsEnvios.Tables("elementos_bandeja_salida")
                        Me.dsEnvios = Nothing

                        sql = "update semaforo set activo=0, fecha=''"
                        cm.CommandText = sql
                        cm.ExecuteNonQuery()

                        If Not cm Is Nothing Then
                            cm = Nothing
                        End If
                        If Not cn Is Nothing Then
                            If Not cn.State = ConnectionState.Closed Then
                                cn.Close()
                            End If
                            cn = Nothing
                        End If

                        ' dtEnvios here only serves to count the unsent rows left after this one
                        ' was marked.
                        If Me.dtEnvios.Rows.Count = 0 Then
                            ' Only when this was the last unsent row does the answer reach the UI.
                            ' With rows left, the loop goes on and this answer is not shown.
                            Me.Invoke(New Action(Of Object)(AddressOf AccesoUBandejaSalida), New Object() {datoEnvioRespuesta})
                        Else
                            ' Rows remain, so the next one is sent right away instead of waiting
                            ' for a tick.
                            Call tmrTickerEnvioAuxiliar(True)
                        End If
                    Catch exp As System.Exception
                        ' The lock is released only if the error came after its update; otherwise
                        ' it ages out after intervaloSemaforo seconds.
                        tmrTickerEnvio.Enabled = True
                        'Si existiera algun error nos apuntamos que hay que reenviar la recogida.
                        If Not daEnvios Is Nothing Then
                            daEnvios = Nothing
                        End If
                        If Not dsEnvios Is Nothing Then
                            dsEnvios = Nothing
                        End If
                        If Not cm Is Nothing Then
                            cm = Nothing
                        End If
                        If Not cn Is Nothing Then
                            If Not cn.State = ConnectionState.Closed Then
                                cn.Close()
                            End If
                            cn = Nothing
                        End If
                    End Try
                Else
                    ' Answer OK: the lock is released and the next row is sent.
                    sql = "update semaforo set activo=0, fecha=''"
                    cm.CommandText = sql
                    cm.ExecuteNonQuery()

                    If Not cm Is Nothing Then
                        cm = Nothing
                    End If
                    If Not cn Is Nothing Then
                        If Not cn.State = ConnectionState.Closed Then
                            cn.Close()
                        End If
                        cn = Nothing
                    End If
                    Call tmrTickerEnvioAuxiliar(True)
                End If
            Else
                ' Answer KO: the row stays unsent and the lock is released, so the next call picks
                ' the same row again at once.
                sql = "update semaforo set activo=0, fecha=''"
                cm.CommandText = sql
                cm.ExecuteNonQuery()

                If Not cm Is Nothing Then
                    cm = Nothing
                End If
                If Not cn Is Nothing Then
                    If Not cn.State = ConnectionState.Closed Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
                Call tmrTickerEnvioAuxiliar(True)
            End If
        Catch ex As System.Exception
            ' After an outer failure the lock stays taken, so a tick sends again only once its
            ' fecha is older than intervaloSemaforo seconds.
            tmrTickerEnvio.Enabled = True
            ' An answer that can't be read leaves the response open; closing it frees its connection.
            If Not response Is Nothing Then response.Close()
            'Si existiera algun error nos apuntamos que hay que reenviar la recogida
            If Not daEnvios Is Nothing Then
                daEnvios = Nothing
            End If
            If Not dsEnvios Is Nothing Then
                dsEnvios = Nothing
            End If
            If Not cm Is Nothing Then
                cm = Nothing
            End If
            If Not cn Is Nothing Then
                If Not cn.State = ConnectionState.Closed Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the UI thread through Me.Invoke and always re-enables the send timer. ACTUALIZACION
    ''' offers a data update and AUTENTICACION forces a new login. Any other word, including the
    ''' "OK" sent when the queue drains, does nothing more.
    ''' </summary>
    Private Sub AccesoUBandejaSalida(ByVal obj As Object)
        Dim response As String = Convert.ToString(obj)
        tmrTickerEnvio.Enabled = True
        Select Case response
            Case "ACTUALIZACION"
                If SenseAPIs.SenseMessageBox.Show("Es necesario una actualización de las rutas. Con OK se iniciara la actualización. Con CANCELAR la actualización se propondrá más tarde. ¿Qué desea hacer?", "Actualizar Datos", SenseMessageBoxButtons.OkCancel) = Windows.Forms.DialogResult.OK Then
                    Cursor.Current = Cursors.WaitCursor
                    Dim solicitud_actualizacion As Boolean = False
                    Dim f As New funciones
                    Dim grupo_rutas As String = String.Empty
                    ' grupo_rutas is passed empty; the call returns True when the update
                    ' succeeded.
                    solicitud_actualizacion = f.actualizacion_datos(grupo_rutas)
                    f = Nothing
                    Cursor.Current = Cursors.Default
                    If solicitud_actualizacion Then
                        SenseAPIs.SenseMessageBox.Show("Los datos de la aplicación se han actualizado correctamente.", "Actualizar Datos", SenseMessageBoxButtons.OK)
                        'Recargamos la ventana de rutas
                        _ObjFormRutas = frmRutas.GetInstance
                        ' GetInstance returns this same singleton unless it was disposed.
                        ' cargaRutas runs only if the form has loaded, because a fresh one fills
                        ' itself in Load.
                        If Variables.formRutasCargado Then _ObjFormRutas.cargaRutas()
                        _ObjFormRutas.Show()
                    Else
                        SenseAPIs.SenseMessageBox.Show("En estos momentos no se puede actualizar los datos de la aplicación.", "Actualizar Datos", SenseMessageBoxButtons.OK)
                    End If
                Else
                    SenseAPIs.SenseMessageBox.Show("Por favor, recuerde actualizar la aplicación lo antes posible. Gracias.", "Actualizar Datos", SenseMessageBoxButtons.OK)
                    'Debemos apuntar un registro con la cancelación de la actualización para poder hacer seguimiento
                    Dim datosCancelacion As String = "?accion=cancelacion_actualizacion_automatica&imei=" & Variables.imei & "&fecha_dispositivo=" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
                    ' The refusal is queued as an outbox row, so the send loop reports it to the
                    ' service later.
                    Dim f As New funciones
                    f.guardar_bandeja_salida(datosCancelacion)
                    f = Nothing
                End If
            ' The service rejected the session. The driver's row in inicios_sesion is deleted,
            ' with database errors ignored, and the app returns to the start screen.
            Case "AUTENTICACION"
                'Borramos el inicio de sesion
                cn = New SqlCeConnection(Variables.connectionString)
                sql = "Delete From inicios_sesion where id_conductor=@id_conductor"

                Try
                    cn.Open()
                    cm = New SqlCeCommand(sql, cn)
                    cm.Parameters.AddWithValue("@id_conductor", Variables.id_conductor)
                    cm.ExecuteNonQuery()
                    cm = Nothing
                    If Not cn Is Nothing Then
                        If Not cn.State = ConnectionState.Closed Then
                            cn.Close()
                        End If
                        cn = Nothing
                    End If
                Catch exp As System.Exception
                    If Not cn Is Nothing Then
                        If Not cn.State = ConnectionState.Closed Then
                            cn.Close()
                        End If
                        cn = Nothing
                    End If
                End Try
                SenseAPIs.SenseMessageBox.Show("Al pulsar en OK se redirigira a la pantalla de inicio de la aplicación y tendra que identificarse de nuevo en la aplicación.", "Información", SenseMessageBoxButtons.OK)
                'Redirigimos a la ventana de inicio de la aplicacion
                Me._ObjFormInicio = frmInicio.GetInstance
                Me._ObjFormInicio.cargar_inicio()
                Me._ObjFormInicio.Show()
        End Select
    End Sub

    ''' <summary>
    ''' Re-enables the send timer. Its Object parameter matches the Action(Of Object) shape used
    ''' with Me.Invoke.
    ''' </summary>
    Private Sub ReiniciarTimerEnvio(ByVal obj As Object)
        tmrTickerEnvio.Enabled = True
    End Sub

    Private Sub mnRecargar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnRecargar.Click
        Call cargaRutas()
    End Sub


    ''' <summary>
    ''' Menu screens follow one pattern: take the singleton, reload it if it was loaded before (Load
    ''' fills it the first time), then Show.
    ''' </summary>
    Private Sub mnTrasvase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnTrasvase.Click
        Me._ObjFormTrasvase = frmTrasvase.GetInstance
        If Variables.formTrasvaseCargado Then
            Me._ObjFormTrasvase.cargar_trasvase()
        End If
        Me._ObjFormTrasvase.Show()
    End Sub

    Private Sub mnImprimir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnImprimir.Click
        Me._ObjFormInformeRuta = frmInformeRuta.GetInstance
        If Variables.formInformeCargado Then
            Me._ObjFormInformeRuta.cargar_informe()
        End If
        Me._ObjFormInformeRuta.Show()
    End Sub

    ''' <summary>
    ''' Queues a manual update request as an outbox row, with at most one pending at a time. The
    ''' send loop delivers it, and the reply comes back through AccesoUBandejaSalida.
    ''' </summary>
    Private Sub mnActualizar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnActualizar.Click
        Dim reader As SqlCeDataReader = Nothing
        If SenseAPIs.SenseMessageBox.Show("¿Desea forzar una actualización de datos?. Pulse OK y el proceso comenzará en cuanto sea posible.", "Actualizar Datos", SenseMessageBoxButtons.OkCancel) = Windows.Forms.DialogResult.OK Then
            'Abrimos la conexion a la BBDD
            cn = New SqlCeConnection(Variables.connectionString)
            sql = "select * from bandeja_salida where enviado=0 and variables like '%actualizacion_manual%'"
            Try
                cn.Open()
                cm = New SqlCeCommand(sql, cn)
                reader = cm.ExecuteReader()
                cm = Nothing
                ' No unsent row mentions actualizacion_manual yet, so a new request is queued. A
                ' second tap while one is waiting only shows a message.
                If Not reader.Read Then
                    Dim datosActualizacionManual As String = "?accion=actualizacion_manual&imei=" & Variables.imei & "&fecha_dispositivo=" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
                    Dim f As New funciones
                    f.guardar_bandeja_salida(datosActualizacionManual)
                    f = Nothing
                Else
                    'Ya hay una solicitud de actualizacion
                    SenseAPIs.SenseMessageBox.Show("Ya hay una solicitud de actualización pendiente. Espere a que concluya la solicitud anterior.", "Actualizar Datos", SenseMessageBoxButtons.OK)
                End If
                If Not reader Is Nothing Then
                    If Not reader.IsClosed Then
                        reader.Close()
                    End If
                    reader = Nothing
                End If
                If Not cn Is Nothing Then
                    If Not cn.State = ConnectionState.Closed Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            Catch exp As System.Exception
                If Not reader Is Nothing Then
                    If Not reader.IsClosed Then
                        reader.Close()
                    End If
                    reader = Nothing
                End If
                If Not cn Is Nothing Then
                    If Not cn.State = ConnectionState.Closed Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Only switches to the start screen; this form and its send timer are not stopped here.
    ''' </summary>
    Private Sub mnCerrarSesion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnCerrarSesion.Click
        If SenseAPIs.SenseMessageBox.Show("Está a punto de cerrar su sesión de trabajo.¿Está usted seguro?", "Cerrar Sesión", SenseMessageBoxButtons.OkCancel) = Windows.Forms.DialogResult.OK Then
            'Redirigimos a la ventana de inicio de la aplicacion
            Me._ObjFormInicio = frmInicio.GetInstance
            Me._ObjFormInicio.cargar_inicio()
            Me._ObjFormInicio.Show()
        End If
    End Sub

    ''' <summary>
    ''' Queues an apagar_app row, starts the device shutdown program, and disposes the detail
    ''' screen's controls if that screen was loaded, along with this form's list, then exits. The
    ''' queued row is only stored here; the outbox loop is what sends rows.
    ''' </summary>
    Private Sub mnSalir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnSalir.Click
        If SenseAPIs.SenseMessageBox.Show("Está a punto de salir de la aplicación y de apagar el terminal.¿Está usted seguro?", "Cerrar Aplicación", SenseMessageBoxButtons.OkCancel) = Windows.Forms.DialogResult.OK Then
            Dim datos As String = "?accion=apagar_app&imei=" & Variables.imei & "&fecha_dispositivo=" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
            Dim f As New funciones
            f.guardar_bandeja_salida(datos)
            f = Nothing
            Try
                Dim newProc = New System.Diagnostics.Process()
                Dim startInfo As New System.Diagnostics.ProcessStartInfo()
                ' A failure to start shutdown.exe is ignored, and the app still exits.
                startInfo.FileName = "\windows\shutdown.exe"
                startInfo.Arguments = ""
                newProc.StartInfo = startInfo
                newProc.Start()
            Catch exp As System.Exception

            End Try
            If Variables.formRecogidasDetalleCargado Then
                Me._ObjFormRecogidaDetalle = frmRecogidaDetalle.GetInstance
                Me._ObjFormRecogidaDetalle.lbl1.Dispose()
                Me._ObjFormRecogidaDetalle.lbl2.Dispose()
                Me._ObjFormRecogidaDetalle.lbl3.Dispose()
                Me._ObjFormRecogidaDetalle.lbl4.Dispose()
                Me._ObjFormRecogidaDetalle.lblDeposito.Dispose()
                Me._ObjFormRecogidaDetalle.lblDepositos.Dispose()
                Me._ObjFormRecogidaDetalle.lblMuestra.Dispose()
                Me._ObjFormRecogidaDetalle.lblLitros.Dispose()
                Me._ObjFormRecogidaDetalle.lblSimogan.Dispose()
                Me._ObjFormRecogidaDetalle.lblIncidencias.Dispose()
                Me._ObjFormRecogidaDetalle.lblTemperatura.Dispose()
                Me._ObjFormRecogidaDetalle.lblCodMuestra.Dispose()
                Me._ObjFormRecogidaDetalle.btnGuardar.Dispose()
                Me._ObjFormRecogidaDetalle.btnImprimir.Dispose()
                Me._ObjFormRecogidaDetalle.cbSimogan.Dispose()
                Me._ObjFormRecogidaDetalle.cbIncidencias.Dispose()
                Me._ObjFormRecogidaDetalle.chkDeposito1.Dispose()
                Me._ObjFormRecogidaDetalle.chkDeposito2.Dispose()
                Me._ObjFormRecogidaDetalle.chkDeposito3.Dispose()
                Me._ObjFormRecogidaDetalle.chkDeposito4.Dispose()
                Me._ObjFormRecogidaDetalle.chkMuestra.Dispose()
                Me._ObjFormRecogidaDetalle.txtLitros.Dispose()
                Me._ObjFormRecogidaDetalle.txtTemperatura.Dispose()
                Me._ObjFormRecogidaDetalle.txtCodMuestra.Dispose()
            End If
            Me.senseListCtrl.Dispose()
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Closes the route chosen in OnClickGeneric, held in Variables.codigo_ruta, which cargaRutas
    ''' resets to empty. The closing time uses the dd/MM/yyyy HH:mm format. On success the list is
    ''' reloaded so the route's new state shows.
    ''' </summary>
    Private Sub mnCerrarRecogida_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnCerrarRecogida.Click
        If SenseAPIs.SenseMessageBox.Show("Esta apunto de hacer el cierre de recogida. ¿Está usted seguro?", "Cierre Recogida", SenseMessageBoxButtons.OkCancel) = Windows.Forms.DialogResult.OK Then
            Cursor.Current = Cursors.WaitCursor
            Dim f As New funciones
            Dim solicitud_finalizacion As Boolean = False
            Dim fecha_ruta As String = DateTime.Now.ToString("dd/MM/yyyy HH:mm")
            solicitud_finalizacion = f.guardar_fin_ruta(Variables.codigo_ruta, Variables.id_conductor, fecha_ruta)
            f = Nothing

            If solicitud_finalizacion Then
                Cursor.Current = Cursors.Default
                SenseAPIs.SenseMessageBox.Show("El cierre de recogida se ha hecho correctamente.", "Información", SenseMessageBoxButtons.OK)
                Call cargaRutas()
            Else
                Cursor.Current = Cursors.Default
                SenseAPIs.SenseMessageBox.Show("El cierre de recogida NO se ha realizado.", "ERROR", SenseMessageBoxButtons.OK)
            End If
        End If
    End Sub

    Private Sub mnEnvios_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnEnvios.Click
        Me._ObjFormBandejaSalida = frmBandejaSalida.GetInstance
        If Variables.formBandejaSalidaCargado Then
            Me._ObjFormBandejaSalida.cargar_bandeja_de_salida()
        End If
        Me._ObjFormBandejaSalida.Show()
    End Sub

    ''' <summary>
    ''' Toggles Variables.modal_abierto between True and False.
    ''' </summary>
    Public Function cambiar_modal_abierto() As Boolean
        If Variables.modal_abierto Then
            Variables.modal_abierto = False
        Else
            Variables.modal_abierto = True
        End If
    End Function

End Class
