' Shows the pickups of the current route in a touch list, split into pending rows (estado '0') and
' done rows, and lets the user open one, reload, queue a manual data update, print blank receipts,
' close the route or shut the terminal down. The form is kept as a single instance reached through
' GetInstance, and it reaches sibling forms the same way: it calls their load routine only when
' the matching global "loaded" flag is set, then shows them. Route, driver and route state come
' from shared globals such as codigo_ruta, estado_ruta and id_conductor. A click on the list maps
' the item's position back to a row of dtRecogidasPendientes or dtRecogidasHechas, so
' cargar_recogidas must build the list in the exact order those click handlers expect. When the
' detail or transfer form raises its closed event, the list is reloaded.
Imports System.Data.SqlServerCe
Imports tecladoNumericoIntermec
Imports Intermec.Print


Public Class frmRecogidas

#Region "DECLARACION DE VARIABLES PARA EL FORMULARIO"

    'Declaramos las variables que vamos a utilizar en este formulario
    Dim sql As String
    ''' <summary>
    ''' Each handler below opens a new connection in this field and sets it back to Nothing once it
    ''' is closed.
    ''' </summary>
    Public cn As SqlCeConnection
    Public cm As SqlCeCommand
    Private daRecogidas As SqlCeDataAdapter
    Private dsRecogidas As DataSet
    ''' <summary>
    ''' Rows of pending pickups, in the same order as their list items; OnClickGeneric_Pendientes
    ''' reads the row at the item's Index minus 3.
    ''' </summary>
    Public dtRecogidasPendientes As DataTable
    ''' <summary>
    ''' Rows of done pickups, listed after the pending block; OnClickGeneric_Hechas reaches them by
    ''' subtracting the pending count and four other list slots.
    ''' </summary>
    Public dtRecogidasHechas As DataTable
#End Region

#Region "DECLARACION DE VARIABLES PARA EL OBJETO SINGLETON"
    'Declaracion Variables Singleton
    Private Shared _ObjSingleton As frmRecogidas = Nothing

    'Para generar Mutex
    Private Shared _Mutex As System.Threading.Mutex = Nothing

    'Funcion GetInstace para obtener una instancia de este Forms.
    Private WithEvents _ObjFormInicio As frmInicio
    ''' <summary>
    ''' The sibling forms are held in WithEvents fields so that the closed events of the transfer
    ''' and detail forms reach the reload handlers below.
    ''' </summary>
    Private WithEvents _ObjFormTrasvase As frmTrasvase
    Private WithEvents _ObjFormRutas As frmRutas
    Private WithEvents _ObjFormRecogidaDetalle As frmRecogidaDetalle
    Private WithEvents _ObjFormInformeRuta As frmInformeRuta

#End Region

#Region "DECLARACION EVENTO DELEGADO"

    'El manejador de eventos recibe un "objeto" que es el formulario y las EventArgs.
    Public Delegate Sub FormularioSingletonCerradoPorElUsuarioEventHandler(ByVal sender As Object, ByVal ev As EventArgs)
    Public Event FormularioSingletonCerradoPorElUsuario As FormularioSingletonCerradoPorElUsuarioEventHandler

#End Region

#Region "FUNCIONES PARA EL OBJETO SINGLETON"

    ''' <summary>
    ''' Detecta si el objeto es nulo o se ha descargado.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Comprueba si el objeto _ObjSingleton ya ha sido creado o no</remarks>
    Public Shared ReadOnly Property IsNothing() As Boolean
        Get

            'Por defecto no es nulo _ObjSingleton.
            Dim lSwitch As Boolean = False

            'Si es nulo o se ha descargado, lo pongo a true lSwitch, indicando que si es nula.
            If _ObjSingleton Is Nothing Then
                ' The form has never been created, so GetInstance must build it.
                lSwitch = True
            ElseIf _ObjSingleton.IsDisposed Then
                ' A closed form is disposed but the static field still points to it, so it also
                ' counts as missing and a new one is built.
                lSwitch = True
            End If

            'Devuelvo TRUE en caso de estar descargado o no haberse iniciado.
            Return lSwitch

        End Get
    End Property


    ''' <summary>
    ''' Mantener una y solo una instancia de este Form.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Funcion para obtener una instancia de este Forms.</remarks>
    Public Shared ReadOnly Property GetInstance() As frmRecogidas
        Get

            Try

                'Comprobamos que el objeto no ha sido creado o fue descargado.
                If IsNothing Then

                    'Con el uso de Mutex garatizamos que solo una instancia del objeto Static pueda
                    'ser creada y que en caso de estar siendo creada; desde otro proceso, el siguiente 
                    'espere a que la instancia se haya creado para poder hacer uso de ella.
                    If _Mutex Is Nothing Then
                        ' The mutex is created on demand and set to Nothing again once the
                        ' instance exists, so each later creation makes a new one.
                        _Mutex = New System.Threading.Mutex
                    End If
                    _Mutex.WaitOne()

                    'Vuelvo a comprobar (si, de nuevo),ya que puede que cuando se esperase antes
                    'el objeto ya estuviera creado; pero con esto aseguro el multithreading.
                    If IsNothing Then
                        _ObjSingleton = New frmRecogidas
                    End If

                    _Mutex.ReleaseMutex()

                    If Not _Mutex Is Nothing Then
                        _Mutex = Nothing
                    End If
                End If

            Catch ex As System.Exception
                ' The form's own error goes on to the caller; there is no instance to return.
                Throw
            End Try

            'Siempre traigo el formulario que este al frente.
            _ObjSingleton.BringToFront()

            'Devuelvo la instancia del objeto.
            Return _ObjSingleton

        End Get
    End Property


    ''' <summary>
    ''' Destruye la instancia de este objeto.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub KillInstance()
        ' Disposes the form and clears the static field, so the next GetInstance call creates a
        ' fresh form and its Load handler runs again.
        Try
            'Neceseario para evitar errores Multithreading, pero mantiene una unica instancia.
            If Not _Mutex Is Nothing Then
                _Mutex = Nothing
            End If

            'Elimino el Static.
            If Not (_ObjSingleton Is Nothing) Then

                'Vuelvo Nulo el objeto para que se elimine la instancia.
                If TypeOf _ObjSingleton Is IDisposable Then
                    DirectCast(_ObjSingleton, IDisposable).Dispose()
                End If
                _ObjSingleton = Nothing

            End If

        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

#End Region

#Region "FUNCIONES GENERALES PARA EL FORMULARIO"

    ''' <summary>
    ''' Reloads the list when the detail form reports it was closed, so the pending and done
    ''' sections reflect the current estado of each pickup in the database.
    ''' </summary>
    Private Sub _ObjFormRecogidaDetalle_FormularioSingletonCerradoPorElUsuario(ByVal sender As Object, ByVal ev As System.EventArgs) Handles _ObjFormRecogidaDetalle.FormularioSingletonCerradoPorElUsuario
        Call cargar_recogidas()
    End Sub
    ''' <summary>
    ''' Same reload when the transfer form reports it was closed.
    ''' </summary>
    Private Sub _ObjFormTrasvase_FormularioSingletonCerradoPorElUsuario(ByVal sender As Object, ByVal ev As System.EventArgs) Handles _ObjFormTrasvase.FormularioSingletonCerradoPorElUsuario
        Call cargar_recogidas()
    End Sub

    'Funciones que se cargar al iniciar el formulario.
    Private Sub frmRecogidas_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Global flag that mnImprimir_Click checks before it calls cargar_informe; it is set
        ' before the first load of the list.
        formRecogidasCargado = True
        Call cargar_recogidas()
    End Sub

    'Funcion que carga las recogidas asignadas a una ruta
    Public Sub cargar_recogidas()
        ' Puts the CN50 keyboard back on its normal plane on every load or reload, whatever plane
        ' a previous form left it on.
        If CN50KeyboardPlane.GetCurrentPlane <> CN50KeyboardPlane.KeyBoardPlanes.Normal Then
            CN50KeyboardPlane.KeyBoardPlane = CN50KeyboardPlane.KeyBoardPlanes.Normal
        End If

        'Cargamos el Titulo
        senseHeaderCtrl.Text = "Recogidas"
        ' modo_app 1 adds "(B)" to the title; any other value keeps the plain title.
        If modo_app = 1 Then
            senseHeaderCtrl.Text = "Recogidas (B)"
        End If

        'Limpio el Panel para que no se me repita
        Call Me.senseListCtrl.Clear()

        'Cargamos los datos del conductor seleccionado
        Dim encabezado As String = String.Empty
        Dim estado_texto As String

        'Definimos cuantos caracteres escribimos para el nombre del conductor y la matricula
        Dim longitud_conductor, longitud_matricula, longitud_total As Integer
        longitud_conductor = nombre_conductor.Length
        ' The +2 counts the brackets that are placed around the plate in the header.
        longitud_matricula = matricula_camion.Length + 2
        longitud_total = longitud_conductor + longitud_matricula

        'definimos la clase
        Dim fn As New funciones

        ' The filler count is len_cabecera minus name and bracketed plate minus 1; for example,
        ' with len_cabecera 40, a 10-character name and a 7-character plate, total is 19 and
        ' poner_espacios gets 20.
        encabezado = nombre_conductor & fn.poner_espacios(0, (len_cabecera - longitud_total) - 1) & "[" & matricula_camion & "]"
        fn = Nothing

        'Introducimos el conductor y el vehiculo
        Call Me.senseListCtrl.AddItem(New BribeRia.SenseSDK.SensePanelDividerItem("Divider01", encabezado))

        'Cargamos las recogidas pendientes y realizadas
        estado_texto = "Iniciada"
        ' estado_ruta "0" shows Sin Iniciar and "2" shows Finalizada; any other value, including
        ' "1", keeps Iniciada.
        If estado_ruta = "0" Then
            estado_texto = "Sin Iniciar"
        ElseIf estado_ruta = "2" Then
            estado_texto = "Finalizada"
        End If
        Call Me.senseListCtrl.AddItem(New BribeRia.SenseSDK.SensePanelDividerItem("Divider02", "-----" & nombre_ruta & "-----" & "[" & estado_texto & "]"))


        '***********************     RECOGEMOS LAS RECOGIDAS ASOCIADAS A LA RUTA    *****************************
        Me.cn = New SqlCeConnection(connectionString)

        'definimos el dataset
        Me.dsRecogidas = New DataSet()

        'Ponemos el sql para la fuente de datos
        Try
            ' One connection serves both queries and is closed only in the second Try block, on
            ' success or on failure.
            cn.Open()

            'Recogidas Pendientes (estado=0)
            Me.sql = "select recogidas.id, ganaderos.codigo, ganaderos.nombre, recogidas.estado, recogidas.simogan from recogidas inner join ganaderos on recogidas.codigo_ganadero=ganaderos.codigo where recogidas.codigo_ruta=@codigo_ruta1 and recogidas.estado='0' and ganaderos.codigo_ruta=@codigo_ruta2 order by orden asc"
            ' Both the pickup and its farmer must belong to the route; rows come ordered by orden,
            ' and that order becomes the list order the click handlers rely on.
            daRecogidas = New SqlCeDataAdapter(sql, cn)
            ' If() binds an empty string when the global route code is Nothing, so the parameter
            ' value is never Nothing.
            daRecogidas.SelectCommand.Parameters.AddWithValue("@codigo_ruta1", If(codigo_ruta, String.Empty))
            daRecogidas.SelectCommand.Parameters.AddWithValue("@codigo_ruta2", If(codigo_ruta, String.Empty))
            Me.daRecogidas.Fill(Me.dsRecogidas, "recogidas_pendientes")
            daRecogidas = Nothing

        Catch ex As Exception

        End Try
        ' A failed query leaves no table, and the list is then built from an empty one.
        dtRecogidasPendientes = If(dsRecogidas.Tables("recogidas_pendientes"), New DataTable)
        Try
            'Recogidas Realizadas
            Me.sql = "select recogidas.id, ganaderos.codigo, ganaderos.nombre, recogidas.estado, recogidas.simogan from recogidas inner join ganaderos on recogidas.codigo_ganadero=ganaderos.codigo where recogidas.codigo_ruta=@codigo_ruta1 and ganaderos.codigo_ruta = @codigo_ruta2 and recogidas.estado <> '0' order by orden asc"
            ' Same join, but any estado other than '0' lands in this table.
            daRecogidas = New SqlCeDataAdapter(sql, cn)
            daRecogidas.SelectCommand.Parameters.AddWithValue("@codigo_ruta1", If(codigo_ruta, String.Empty))
            daRecogidas.SelectCommand.Parameters.AddWithValue("@codigo_ruta2", If(codigo_ruta, String.Empty))
            Me.daRecogidas.Fill(Me.dsRecogidas, "recogidas_hechas")
            daRecogidas = Nothing


            If Not cn Is Nothing Then
                If cn.State <> ConnectionState.Closed Then cn.Close()
                cn = Nothing
            End If
        Catch ex As Exception
            If Not cn Is Nothing Then
                If cn.State <> ConnectionState.Closed Then cn.Close()
                cn = Nothing
            End If
        End Try

        'cargamos las recogidas realizadas.
        dtRecogidasHechas = If(dsRecogidas.Tables("recogidas_hechas"), New DataTable)

        dsRecogidas = Nothing

        '*************** MONTAMOS LA LISTA ********************
        Call Me.senseListCtrl.BeginUpdate()

        'Introducimos un separador de recogidas pendientes
        If (dtRecogidasPendientes.Rows.Count > 0) Or (dtRecogidasHechas.Rows.Count > 0) Then
            Call Me.senseListCtrl.AddItem(New BribeRia.SenseSDK.SensePanelDividerItem("Divider03", "--------------------PENDIENTES---------------------"))
            If dtRecogidasPendientes.Rows.Count > 0 Then
                Dim i As Integer
                For i = 0 To dtRecogidasPendientes.Rows.Count - 1
                    ' The query already limits rows to estado '0', so this check keeps exactly one
                    ' list item per row and the Index minus 3 mapping stays aligned.
                    If dtRecogidasPendientes.Rows(i).Item("estado").ToString = "0" Then
                        Dim newItem As New MyPanelItem1
                        newItem.ShowSeparator = True
                        newItem.SecondaryText = String.Format("{0}", "[" & dtRecogidasPendientes.Rows(i).Item("codigo").ToString & "] " & dtRecogidasPendientes.Rows(i).Item("nombre").ToString)

                        ' Each item shares one handler, which finds its row from the item's
                        ' position alone.
                        AddHandler newItem.OnClick, AddressOf Me.OnClickGeneric_Pendientes
                        Call Me.senseListCtrl.AddItem(newItem)
                    End If
                Next
            Else
                ' The placeholder still takes one list slot, which OnClickGeneric_Hechas counts
                ' when it locates the first done row.
                Dim newItem As New MyPanelItem1
                newItem.PrimaryText = String.Format("{0}", "Sin recogidas pendientes.")
                Call Me.senseListCtrl.AddItem(newItem)
            End If
            Call Me.senseListCtrl.AddItem(New BribeRia.SenseSDK.SensePanelDividerItem("Divider04", "--------------------REALIZADAS---------------------"))
            If dtRecogidasHechas.Rows.Count > 0 Then
                Dim i As Integer
                For i = 0 To dtRecogidasHechas.Rows.Count - 1
                    ' The query excludes estado '0', so every done row gets an item and the offset
                    ' used in OnClickGeneric_Hechas holds.
                    If dtRecogidasHechas.Rows(i).Item("estado").ToString <> "0" Then
                        Dim newItem As New MyPanelItem1
                        newItem.ShowSeparator = True
                        newItem.SecondaryText = String.Format("{0}", "[" & dtRecogidasHechas.Rows(i).Item("codigo").ToString & "] " & dtRecogidasHechas.Rows(i).Item("nombre").ToString)
                        AddHandler newItem.OnClick, AddressOf Me.OnClickGeneric_Hechas
                        Call Me.senseListCtrl.AddItem(newItem)
                    End If
                Next
            Else
                Dim newItem As New MyPanelItem1
                newItem.PrimaryText = String.Format("{0}", "Sin recogidas hechas.")
                Call Me.senseListCtrl.AddItem(newItem)
            End If
        Else
            Dim newItem As New MyPanelItem1
            newItem.PrimaryText = String.Format("{0}", "Sin recogidas asignadas.")
            Call Me.senseListCtrl.AddItem(newItem)
        End If


        Call Me.senseListCtrl.EndUpdate()

    End Sub
    Private Sub OnClickGeneric_Pendientes(ByVal Sender As Object)

        Dim indice As Integer
        ' Three dividers (driver, route, PENDIENTES) come before the first pending item, so with
        ' positions counted from zero the item at 3 maps to row 0 and the item at 5 to row 2.
        indice = CType(Sender, MyPanelItem1).Index - 3
        Try
            'variables globales
            id_recogida = Convert.ToInt32(dtRecogidasPendientes.Rows(indice).Item("id"))
        Catch ex As Exception
            ' If the id is missing or not numeric, id_recogida becomes 0 and the other globals are
            ' still read from the row.
            id_recogida = 0
        End Try

        ' Only the id read is guarded; an index outside the table throws from these reads.
        codigo_ganadero = dtRecogidasPendientes.Rows(indice).Item("codigo")
        nombre_ganadero = dtRecogidasPendientes.Rows(indice).Item("nombre")
        estado_recogida = dtRecogidasPendientes.Rows(indice).Item("estado")

        ' When formRecogidasDetalleCargado is False, the detail form is only shown, without
        ' calling cargar_recogida_detalle.
        _ObjFormRecogidaDetalle = frmRecogidaDetalle.GetInstance()
        If formRecogidasDetalleCargado = True Then _ObjFormRecogidaDetalle.cargar_recogida_detalle()
        _ObjFormRecogidaDetalle.Show()

    End Sub
    Private Sub OnClickGeneric_Hechas(ByVal Sender As Object)
        'obtenemos el primer index del primer item 
        Dim indice, total_pendientes As Integer
        total_pendientes = dtRecogidasPendientes.Rows.Count
        ' With no pending rows the list holds one placeholder item, so the pending block still
        ' takes one slot.
        If total_pendientes <= 0 Then total_pendientes = 1

        Try
            ' Four other slots (three dividers before the block, REALIZADAS after it) plus the
            ' pending block come first; for example, with 2 pending rows the first done item sits
            ' at 6, and 6 - 2 - 4 gives row 0.
            indice = CType(Sender, MyPanelItem1).Index - total_pendientes - 4
            Try
                'variables globales
                id_recogida = Convert.ToInt32(dtRecogidasHechas.Rows(indice).Item("id"))
            Catch ex As Exception
                id_recogida = 0
            End Try

            codigo_ganadero = dtRecogidasHechas.Rows(indice).Item("codigo")
            nombre_ganadero = dtRecogidasHechas.Rows(indice).Item("nombre")
            estado_recogida = dtRecogidasHechas.Rows(indice).Item("estado")

            _ObjFormRecogidaDetalle = frmRecogidaDetalle.GetInstance()
            If formRecogidasDetalleCargado = True Then _ObjFormRecogidaDetalle.cargar_recogida_detalle()
            _ObjFormRecogidaDetalle.Show()

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Rebuilds the whole list from the database.
    ''' </summary>
    Private Sub mnRecarga_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnRecarga.Click
        'Recargamos el contenido
        Call cargar_recogidas()
    End Sub

    Private Sub mnTrasvase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnTrasvase.Click
        ' The transfer form reloads its data only if it was loaded before; otherwise it is just
        ' shown.
        _ObjFormTrasvase = frmTrasvase.GetInstance()
        If formTrasvaseCargado = True Then _ObjFormTrasvase.cargar_trasvase()
        _ObjFormTrasvase.Show()
    End Sub

    Private Sub mnImprimir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnImprimir.Click

        _ObjFormInformeRuta = frmInformeRuta.GetInstance()
        ' The report is rebuilt whenever formRecogidasCargado is True, which frmRecogidas_Load
        ' sets.
        If formRecogidasCargado = True Then _ObjFormInformeRuta.cargar_informe()
        _ObjFormInformeRuta.Show()

    End Sub

    Private Sub mnActualizar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnActualizar.Click

        Dim myReader As SqlCeDataReader = Nothing
        If BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("¿Desea forzar una actualización de datos?. Pulse OK y el proceso comenzará en cuanto sea posible.", "Actualizar Datos", BribeRia.SenseSDK.SenseMessageBoxButtons.OKCancel) = DialogResult.OK Then

            Me.cn = New SqlCeConnection(connectionString)

            'Comprobamos si hay alguna actualizacion pendiente.
            sql = "select * from bandeja_salida where enviado=0 and variables like '%actualizacion_manual%'"
            Try

                cn.Open()

                cm = New SqlCeCommand(sql, cn)
                ' Any unsent outbox row whose variables contain actualizacion_manual blocks a new
                ' request, so at most one manual update waits at a time.
                myReader = cm.ExecuteReader()
                cm = Nothing
                If Not myReader.Read() Then

                    'guardamos la IDENTIFICACION
                    Dim vars_ident As String
                    ' Query-string style record with the action, the device IMEI and the device
                    ' clock in dd/MM/yyyy HH:mm:ss, handed to guardar_bandeja_salida.
                    vars_ident = "?accion=actualizacion_manual&imei=" & Variables.imei & "&fecha_dispositivo=" & Date.Now.ToString("dd/MM/yyyy HH:mm:ss")
                    'definimos la clase
                    Dim funciones As New funciones
                    funciones.guardar_bandeja_salida(vars_ident)
                    funciones = Nothing
                Else
                    BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Ya hay una solicitud de actualización pendiente. Espere a que concluya la solicitud anterior.", "Actualizar Datos", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
                End If

                ' The reader is closed before its connection, both here and in the Catch block,
                ' and any error is swallowed without a message.
                If Not myReader Is Nothing Then
                    If Not myReader.IsClosed Then myReader.Close()
                    myReader = Nothing
                End If

                If Not cn Is Nothing Then
                    If cn.State <> ConnectionState.Closed Then cn.Close()
                    cn = Nothing
                End If

            Catch ex As Exception
                If Not myReader Is Nothing Then
                    If Not myReader.IsClosed Then myReader.Close()
                    myReader = Nothing
                End If

                If Not cn Is Nothing Then
                    If cn.State <> ConnectionState.Closed Then cn.Close()
                    cn = Nothing
                End If
            End Try


        End If

    End Sub

    Private Sub mnCerrarSesion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnCerrarSesion.Click
        If BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Está a punto de cerrar su sesión de trabajo.¿Está usted seguro?", "Cerrar Sesión", BribeRia.SenseSDK.SenseMessageBoxButtons.OKCancel) = DialogResult.OK Then

            ' Returns to the start form after reloading it; this form is not hidden here.
            _ObjFormInicio = frmInicio.GetInstance()
            Call _ObjFormInicio.cargar_inicio()
            _ObjFormInicio.Show()
        End If

    End Sub

    Private Sub mnSalir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnSalir.Click
        If BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Está a punto de salir de la aplicación y de apagar el terminal.¿Está usted seguro?", "Cerrar Aplicación", BribeRia.SenseSDK.SenseMessageBoxButtons.OKCancel) = DialogResult.OK Then
            'guardamos la bandeja de salida
            Dim vars_ident As String
            ' The apagar_app outbox record is stored before the shutdown process is started.
            vars_ident = "?accion=apagar_app&imei=" & Variables.imei & "&fecha_dispositivo=" & Date.Now.ToString("dd/MM/yyyy HH:mm:ss")
            'definimos la clase
            Dim funciones As New funciones
            funciones.guardar_bandeja_salida(vars_ident)
            funciones = Nothing


            'Apagamos el dispositivo
            Try
                Dim myProcess As New System.Diagnostics.Process()
                Dim myProcessStartInfo As _
                New System.Diagnostics.ProcessStartInfo()

                ' Runs the device shutdown program with no arguments; if it cannot be started, the
                ' error is ignored and the exit goes on.
                myProcessStartInfo.FileName = "\windows\shutdown.exe"
                myProcessStartInfo.Arguments = ""

                myProcess.StartInfo = myProcessStartInfo
                myProcess.Start()

            Catch ex As Exception


            End Try

            ' When the detail form has been loaded, each of its listed controls is disposed before
            ' the application exits.
            If formRecogidasDetalleCargado = True Then
                _ObjFormRecogidaDetalle = frmRecogidaDetalle.GetInstance()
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

            senseListCtrl.Dispose()
            ' The list control is disposed first, then the application is ended.
            Application.Exit()
        End If

    End Sub

    Private Sub mnFinalizar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim vStr As String = estado_ruta
        ' Only the states "0", "1" and "2" produce a response; any other value does nothing.
        Select Case vStr
            Case "0"
                BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Antes de poder finalizar una ruta tiene que haber hecho al menos una recogida.", "Información", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
            Case "1"
                If BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Esta apunto de finalizar la ruta " & nombre_ruta & ".¿Está usted seguro?", "Finalizar ruta: " & nombre_ruta, BribeRia.SenseSDK.SenseMessageBoxButtons.OKCancel) = DialogResult.OK Then

                    Cursor.Current = Cursors.WaitCursor

                    'guardamos el fin de la ruta
                    Dim funciones As New funciones
                    Dim respuesta As Boolean = False

                    Dim fecha_fin As String
                    ' The end time carries minutes but no seconds, unlike the outbox records.
                    fecha_fin = Date.Now.ToString("dd/MM/yyyy HH:mm")

                    'Cerramos la ruata
                    respuesta = funciones.guardar_fin_ruta(codigo_ruta, id_conductor, fecha_fin)

                    funciones = Nothing
                    'Si se ha guardado correctamente volvemos a las rutas
                    If respuesta = True Then
                        Cursor.Current = Cursors.Default
                        BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("La ruta " & nombre_ruta & " se ha finalizado correctamente.", "Información", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
                        ' On success, goes back to the routes form, reloads it if it was loaded
                        ' before, and hides this form.
                        _ObjFormRutas = frmRutas.GetInstance()
                        If formRutasCargado = True Then _ObjFormRutas.cargaRutas()
                        _ObjFormRutas.Show()
                        Me.Hide()
                    Else
                        Cursor.Current = Cursors.Default
                        BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("La ruta " & nombre_ruta & " NO se ha finalizado.", "ERROR", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
                    End If

                End If
            Case "2"
                BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("La ruta ya ha sido finalizada anteriormente.", "Información", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
        End Select

    End Sub

    Private Sub frmRecogidas_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Call Me.senseListCtrl.Clear()
    End Sub

    Private Sub frmRecogidas_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        senseListCtrl.Dispose()
    End Sub

    Private Sub mnVolver_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnVolver.Click
        Me._ObjFormRutas = frmRutas.GetInstance()
        If formRutasCargado = True Then _ObjFormRutas.cargaRutas()
        _ObjFormRutas.Show()
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Stores the route end through guardar_fin_ruta just as the "1" branch of mnFinalizar_Click
    ''' does, but without checking estado_ruta first.
    ''' </summary>
    Private Sub mnCerrarRecogida_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnCerrarRecogida.Click
        If BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Esta apunto de hacer el cierre de recogida. ¿Está usted seguro?", "Cierre Recogida", BribeRia.SenseSDK.SenseMessageBoxButtons.OKCancel) = DialogResult.OK Then

            Cursor.Current = Cursors.WaitCursor

            'guardamos el fin de la recogida
            Dim funciones As New funciones
            Dim respuesta As Boolean = False

            Dim fecha_fin As String
            fecha_fin = Date.Now.ToString("dd/MM/yyyy HH:mm")

            'Cerramos la ruta
            respuesta = funciones.guardar_fin_ruta(codigo_ruta, id_conductor, fecha_fin)

            funciones = Nothing
            'Si se ha guardado correctamente volvemos a las rutas
            If respuesta = True Then
                Cursor.Current = Cursors.Default
                BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("El cierre de recogida se ha hecho correctamente.", "Información", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
                Me._ObjFormRutas = frmRutas.GetInstance()
                If formRutasCargado = True Then _ObjFormRutas.cargaRutas()
                _ObjFormRutas.Show()
                Me.Hide()
            Else
                Cursor.Current = Cursors.Default
                BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("El cierre de recogida NO se ha realizado.", "ERROR", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Prints one receipt pair for every farmer on the route, filled with buyer, vehicle and farmer
    ''' data while quantity and dates stay blank.
    ''' </summary>
    Private Sub mnImprimirVacias_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnImprimirVacias.Click
        Dim myReader As SqlCeDataReader = Nothing

        ' These locals share names with globals used elsewhere in the form, so the values read
        ' here never change those globals.
        Dim nombre_comprador, cif_comprador, registro_comprador, matricula_camion, remolque_camion As String
        Dim nombre_ganadero, cif_ganadero, simogan, fecha_ini, fecha_fin, fecha As String
        Dim turno, num_ean, codigo_ruta_impr, codigo_ruta_impr_recogida As String
        Dim cantidad As String

        nombre_comprador = String.Empty
        cif_comprador = String.Empty
        registro_comprador = String.Empty
        codigo_ruta_impr_recogida = String.Empty
        ' A 13-space shift value is passed so that the shift field prints as blanks.
        turno = "             "
        matricula_camion = String.Empty
        remolque_camion = String.Empty
        cantidad = String.Empty
        fecha_ini = String.Empty

        nombre_ganadero = String.Empty
        cif_ganadero = String.Empty
        simogan = String.Empty
        num_ean = String.Empty
        fecha = String.Empty
        fecha_fin = String.Empty

        'comenzamos a conectarnos a la base de datos 
        Me.cn = New SqlCeConnection(connectionString)

        'Recogemos los datos del Comprador y el conductor
        Me.sql = "select nombre_comprador, cif_comprador, registro_comprador, matricula_camion, remolque_camion from inicios_sesion where id_conductor=@id_conductor"
        Try

            ' If the open fails, every read below throws and is caught, so the receipts print with
            ' empty header fields.
            cn.Open()

            cm = New SqlCeCommand(sql, cn)
            cm.Parameters.AddWithValue("@id_conductor", If(id_conductor, String.Empty))
            myReader = cm.ExecuteReader
            cm = Nothing

            ' The result of Read is ignored. With no matching row the field reads throw and the
            ' catch leaves all five values empty; a NULL column reads as empty.
            myReader.Read()
            nombre_comprador = myReader("nombre_comprador").ToString()
            cif_comprador = myReader("cif_comprador").ToString()
            registro_comprador = myReader("registro_comprador").ToString()
            matricula_camion = myReader("matricula_camion").ToString()
            remolque_camion = myReader("remolque_camion").ToString()

            If Not myReader Is Nothing Then
                If Not myReader.IsClosed Then myReader.Close()
            End If

        Catch ex As Exception
            nombre_comprador = String.Empty
            cif_comprador = String.Empty
            registro_comprador = String.Empty
            matricula_camion = String.Empty
            remolque_camion = String.Empty
            If Not myReader Is Nothing Then
                If Not myReader.IsClosed Then myReader.Close()
            End If
        End Try

        codigo_ruta_impr = String.Empty
        'Recogemos el codigo de impresion de la ruta
        Me.sql = "select codigo_impr from rutas where codigo=@codigo_ruta"

        Try
            ' Reuses the connection opened above; if that open failed, this throws and the Catch
            ' leaves the code empty.
            cm = New SqlCeCommand(sql, cn)
            cm.Parameters.AddWithValue("@codigo_ruta", If(codigo_ruta, String.Empty))
            myReader = cm.ExecuteReader
            cm = Nothing

            myReader.Read()
            ' No ToString here, so a NULL column or a missing row throws on conversion and the
            ' Catch sets the code to empty.
            codigo_ruta_impr = myReader("codigo_impr")

            If Not myReader Is Nothing Then
                If Not myReader.IsClosed Then myReader.Close()
            End If

        Catch ex As Exception
            codigo_ruta_impr = String.Empty
            If Not myReader Is Nothing Then
                If Not myReader.IsClosed Then myReader.Close()
            End If
        End Try


        'Recogemos los datos del ganadero 
        Me.dsRecogidas = New DataSet()
        Dim dtRecogidas As DataTable
        Try
            ' No estado filter, so pending and done farmers of the route all get a receipt, in
            ' orden order.
            Me.sql = "select ganaderos.nombre, ganaderos.cif, recogidas.simogan, ganaderos.codigo, recogidas.codigo_ruta_impr from recogidas inner join ganaderos on recogidas.codigo_ganadero=ganaderos.codigo where recogidas.codigo_ruta=@codigo_ruta1 and ganaderos.codigo_ruta=@codigo_ruta2 order by orden asc"
            daRecogidas = New SqlCeDataAdapter(sql, cn)
            daRecogidas.SelectCommand.Parameters.AddWithValue("@codigo_ruta1", If(codigo_ruta, String.Empty))
            daRecogidas.SelectCommand.Parameters.AddWithValue("@codigo_ruta2", If(codigo_ruta, String.Empty))
            Me.daRecogidas.Fill(Me.dsRecogidas, "recogidas")
            daRecogidas = Nothing

        Catch ex As Exception
        End Try

        dtRecogidas = If(dsRecogidas.Tables("recogidas"), New DataTable)

        dsRecogidas = Nothing

        'recogemos los datos de las recogidas.
        If Not cn Is Nothing Then
            ' The connection is closed once all three reads are done, before any printing starts.
            If cn.State <> ConnectionState.Closed Then cn.Close()
            cn = Nothing
        End If

        If dtRecogidas.Rows.Count > 0 Then
            If dtRecogidas.Rows.Count > 0 Then
                Dim i As Integer
                Dim imprimir As Boolean = True

                Dim funcionesImprimir As New funcionesImprimir

                For i = 0 To dtRecogidas.Rows.Count - 1
                    Try
                        nombre_ganadero = dtRecogidas.Rows(i).Item("nombre").ToString
                        cif_ganadero = dtRecogidas.Rows(i).Item("cif").ToString
                        simogan = dtRecogidas.Rows(i).Item("simogan").ToString
                        num_ean = dtRecogidas.Rows(i).Item("codigo").ToString
                        codigo_ruta_impr_recogida = dtRecogidas.Rows(i).Item("codigo_ruta_impr").ToString

                        ' For route "0", each row's own print code replaces the route-level one,
                        ' and that value stays in place for later rows.
                        If codigo_ruta = "0" Then
                            codigo_ruta_impr = codigo_ruta_impr_recogida
                        End If


                    Catch ex As Exception
                        ' A failed row read blanks the farmer fields, but codigo_ruta_impr keeps
                        ' whatever value it had before.
                        num_ean = String.Empty
                        nombre_ganadero = String.Empty
                        cif_ganadero = String.Empty
                        simogan = String.Empty
                        codigo_ruta_impr_recogida = String.Empty
                    End Try
                    ' First copy of the receipt for this farmer.
                    imprimir = funcionesImprimir.imprimir_comprobante(nombre_comprador, cif_comprador, registro_comprador, _
                                                                      codigo_ruta_impr, turno, cantidad, matricula_camion, remolque_camion, _
                                                                      num_ean, nombre_ganadero, cif_ganadero, simogan, fecha_ini, fecha_fin, fecha)
                    ' A second copy is printed only when the first call returned True; its result
                    ' is overwritten on the next farmer.
                    If imprimir = True Then imprimir = funcionesImprimir.imprimir_comprobante(nombre_comprador, cif_comprador, registro_comprador, _
                                                                     codigo_ruta_impr, turno, cantidad, matricula_camion, remolque_camion, _
                                                                     num_ean, nombre_ganadero, cif_ganadero, simogan, fecha_ini, fecha_fin, fecha)
                Next
                funcionesImprimir = Nothing

            End If

        End If

        dtRecogidas = Nothing

    End Sub
#End Region
End Class
