' Shows and edits one recogida, loaded from the recogidas table by id_recogida, with fields for
' litres, temperature, tanks, sample flag and incidence. A confirmed save goes through
' funciones.guardar_recogida and, for the print variant, also through
' funcionesImprimir.imprimir_comprobante. The form is reached through GetInstance, which builds at
' most one live instance, and it moves to the trasvase, informe, rutas, recogidas and inicio
' screens through their own GetInstance. cargar_recogida_detalle must run before any save, because
' it fills the fields the save reads back: simogan, id_simogan, modificada, n_recogidas and
' codigo_ruta_impr_recogida_aux. After a save, comprobar_num_recogidas marks a not-started route
' as started and then opens either the routes list or the pending recogidas list. On the print
' path that step waits for a 5-second timer that prints the receipt a second time. Focus and click
' handlers switch the handheld keyboard between its Normal plane and a numeric plane.
Option Explicit On
Imports System.IO
Imports System.Reflection
Imports System.Data.SqlServerCe
Imports BribeRia.SenseSDK
Imports BribeRia.SenseSDK.DrawingCE
Imports BribeRia.SenseSDK.DrawingCE.SenseAPIs
Imports System.Text.RegularExpressions
Imports tecladoNumericoIntermec
Imports Intermec.Print.LinePrinter
Imports Microsoft.WindowsCE.Forms
Imports Microsoft.WindowsCE.Forms.InputModeEditor
Public Class frmRecogidaDetalle
    ''' <summary>
    ''' Result of the last funciones.guardar_recogida call. mnCerrarRecogida_Click declares a local
    ''' of the same name, so the cierre result never lands in this field.
    ''' </summary>
    Private respuesta_accion As Boolean = False
    ''' <summary>
    ''' Sample flag passed to funciones.guardar_recogida. Each confirmed save sets it to "1" when
    ''' chkMuestra is checked and to "0" otherwise.
    ''' </summary>
    Private muestra As String = 0
    ''' <summary>
    ''' Incidence id. guardar_recogida takes it from the cbIncidencias selection; the value "1" is
    ''' the only one that turns on litres, temperature and tank validation and puts the figures,
    ''' rather than the incidence name, on the receipt.
    ''' </summary>
    Private id_incidencia As String = Nothing
    Private sql As String
    Public cn As SqlCeConnection
    Public cm As SqlCeCommand
    Private daRecogidaDetalle As SqlCeDataAdapter
    Private dsRecogidasDetalle As DataSet
    Public dtRecogidaDetalle As DataTable
    Public dtRecogidaDetalleIncidencias As DataTable
    ''' <summary>
    ''' Row count of the recogidas query for id_recogida. It is passed unchanged to
    ''' funciones.guardar_recogida.
    ''' </summary>
    Private n_recogidas As Integer = 0
    ''' <summary>
    ''' The single live instance handed out by GetInstance. It is Nothing before first use and after
    ''' KillInstance.
    ''' </summary>
    Private Shared _ObjSingleton As frmRecogidaDetalle = Nothing
    ''' <summary>
    ''' Unnamed mutex guarding instance creation. GetInstance creates it on demand and drops it
    ''' after each creation.
    ''' </summary>
    Private Shared _Mutex As System.Threading.Mutex = Nothing
#Region " INICIO codigo para trabajar en modo singleton."
    ''' <summary>
    ''' References to the other screens, assigned only when this form navigates to them through
    ''' their GetInstance properties.
    ''' </summary>
    Private WithEvents _ObjFormInicio As frmInicio
    Private WithEvents _ObjFormRecogidas As frmRecogidas
    Private WithEvents _ObjFormTrasvase As frmTrasvase
    Private WithEvents _ObjFormRutas As frmRutas
    Private WithEvents _ObjFormInformeRuta As frmInformeRuta
    ''' <summary>
    ''' Taken from the loaded row's id_simogan column and passed to funciones.guardar_recogida.
    ''' </summary>
    Private id_simogan As Integer = 0
    ''' <summary>
    ''' True when the loaded row already had a non-empty fecha. In that case the receipt prints the
    ''' stored fecha and hora instead of the time of this save.
    ''' </summary>
    Private modificada As Boolean = False
    Private fecha As String = String.Empty
    Private fecha_dispositivo As String = String.Empty
    Private hora As String = String.Empty
    Private minutos As String = String.Empty
    Private nombre_comprador As String = String.Empty
    Private cif_comprador As String = String.Empty
    Private registro_comprador As String = String.Empty
    ''' <summary>
    ''' The loaded row's own codigo_ruta_impr. It replaces the route print code on the receipt when
    ''' codigo_ruta is "0".
    ''' </summary>
    Private codigo_ruta_impr_recogida_aux As String = String.Empty
    Private fecha_imprimir As String = String.Empty
    Private hora_minutos_imprimir As String = String.Empty
    Private matricula_camion_imprimir As String = String.Empty
    Private remolque_camion As String = String.Empty
    Private cif_ganadero As String = String.Empty
    Private simogan As String = Nothing
    Private codigo_muestra As String = String.Empty
    ''' <summary>
    ''' Preformatted receipt line built in guardar_recogida. The timer tick reuses it for the second
    ''' print.
    ''' </summary>
    Private cad_litros_temperatura_muestra As String = String.Empty
    ''' <summary>
    ''' Comma-separated numbers of the checked tanks in ascending order. For example, boxes 2 and 4
    ''' give "2,4". This is the same format that cargar_recogida_detalle splits when it loads the
    ''' cisterna column.
    ''' </summary>
    Private cad_depositos As String = String.Empty
    ''' <summary>
    ''' Created anew on each successful first print. Because the field is WithEvents, assigning a
    ''' new Timer moves the Tick handler to it.
    ''' </summary>
    Public WithEvents tmrTickerImprimir As Timer = Nothing
    Public Event FormularioSingletonCerradoPorElUsuario(ByVal sender As Object, ByVal ev As EventArgs)
    ''' <summary>
    ''' Propiedad que indica si existe una instancia del formulario singleton.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property IsNothing() As Boolean
        Get
            Dim lnBoResult As Boolean = False
            ' True both before the first creation and once the form has been disposed, for example
            ' after Close. In either case the next GetInstance builds a new form.
            If (_ObjSingleton Is Nothing OrElse _ObjSingleton.IsDisposed) Then
                lnBoResult = True
            End If
            Return lnBoResult
        End Get
    End Property
    ''' <summary>
    ''' Propiedad que devuelve la instancia del formulario singleton.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property GetInstance() As frmRecogidaDetalle
        Get
            Try
                If (IsNothing) Then
                    If (_Mutex Is Nothing) Then
                        _Mutex = New System.Threading.Mutex()
                    End If
                    ' The second IsNothing check runs while the mutex is held, so two callers that
                    ' both passed the first check still create only one form.
                    _Mutex.WaitOne()
                    If (IsNothing) Then
                        _ObjSingleton = New frmRecogidaDetalle()
                    End If
                    _Mutex.ReleaseMutex()
                    ' The mutex is set to Nothing after release, so the next creation starts with
                    ' a new mutex.
                    If (_Mutex Is Nothing = False) Then
                        _Mutex = Nothing
                    End If
                End If
            Catch ex As Exception
            End Try
            ' Runs on every read of GetInstance, so each caller that fetches the instance also
            ' brings it to the front. If creation threw, the exception is swallowed above and this
            ' call fails on Nothing.
            _ObjSingleton.BringToFront()
            Return _ObjSingleton
        End Get
    End Property
    ''' <summary>
    ''' Proocedimiento que cierra el formulario singleton.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub KillInstance()
        Try
            ' Dropping the reference disposes the form. The next GetInstance then builds a new
            ' one, and its Load event runs cargar_recogida_detalle again.
            If (_Mutex Is Nothing = False) Then _Mutex = Nothing
            If (_ObjSingleton Is Nothing = False) Then
                If (TypeOf (_ObjSingleton) Is IDisposable) Then
                    CType(_ObjSingleton, IDisposable).Dispose()
                End If
                _ObjSingleton = Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Método que carga el formulario y los datos.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmRecogidaDetalle_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Marks the form as loaded. This form handles formTrasvaseCargado, formRutasCargado and
        ' formRecogidasCargado the same way: it calls another form's loader only once that form
        ' exists, because Load already does the first load.
        formRecogidasDetalleCargado = True
        cargar_recogida_detalle()
    End Sub
    ''' <summary>
    ''' Método que carga la información de la recogida.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub cargar_recogida_detalle()
        ' The form starts on the Normal keyboard plane, so a numeric plane left active from another
        ' screen does not carry over.
        If CN50KeyboardPlane.GetCurrentPlane() <> CN50KeyboardPlane.KeyBoardPlanes.Normal Then
            CN50KeyboardPlane.KeyBoardPlane = CN50KeyboardPlane.KeyBoardPlanes.Normal
        End If
        'Limpiamos las variables de contenido de caracteristicas del ganadero.
        nombre_comprador = String.Empty
        cif_comprador = String.Empty
        registro_comprador = String.Empty
        codigo_ruta_impr_recogida_aux = String.Empty
        fecha_imprimir = String.Empty
        hora_minutos_imprimir = String.Empty
        matricula_camion_imprimir = String.Empty
        remolque_camion = String.Empty
        cif_ganadero = String.Empty
        simogan = Nothing
        codigo_muestra = String.Empty
        cad_litros_temperatura_muestra = String.Empty
        cad_depositos = String.Empty

        'Título
        If nombre_ganadero.Length > 22 Then
            ssHRecogidaDetalle.Text = Microsoft.VisualBasic.Left(nombre_ganadero, 22)
        Else
            ssHRecogidaDetalle.Text = nombre_ganadero
        End If

        'Datos vacios iniciales.
        txtLitros.Text = ""
        txtTemperatura.Text = ""
        chkDeposito1.Checked = False
        chkDeposito2.Checked = False
        chkDeposito3.Checked = False
        chkDeposito4.Checked = False

        'Cabecera de info:
        senseListCtrl.Clear()

        'Hacemos visible los campos
        lblDeposito.Visible = True
        lblSimogan.Visible = True
        cbSimogan.Visible = True
        lblCodMuestra.Visible = False
        txtCodMuestra.Text = String.Empty
        txtCodMuestra.Visible = True
        lblLitros.Visible = True
        txtLitros.Visible = True
        lblTemperatura.Visible = True
        txtTemperatura.Visible = True
        lblDepositos.Visible = True
        lbl1.Visible = True
        lbl2.Visible = True
        lbl3.Visible = True
        lbl4.Visible = True
        chkDeposito1.Visible = True
        chkDeposito2.Visible = True
        chkDeposito3.Visible = True
        chkDeposito4.Visible = True
        lblIncidencias.Visible = True
        cbIncidencias.Visible = True
        lblMuestra.Visible = True
        chkMuestra.Visible = True
        ' Checked by default. The stored muestra value below can clear it.
        chkMuestra.Checked = True
        btnImprimir.Visible = True
        btnGuardar.Visible = True

        ' When codigo_ruta is "0", only Imprimir, which saves and prints, stays available.
        ' codigo_ruta must be numeric text, or CDbl throws.
        If CDbl(codigo_ruta) = 0 Then btnGuardar.Visible = False

        Dim estado As String = String.Empty

        Dim longitud_matricula As Integer
        Dim longitud_conductor As Integer
        Dim long_total As Integer
        longitud_conductor = nombre_conductor.Length
        ' The matrícula length counts its two enclosing brackets. For example, with len_cabecera
        ' 30, a 10-character conductor name and a 7-character matrícula, long_total is 10 + 9 =
        ' 19, and poner_espacios is called with 0 and 30 - 19 - 1 = 10.
        longitud_matricula = matricula_camion.Length + 2 '2 corchetes
        long_total = longitud_conductor + longitud_matricula
        Dim a As New funciones
        Dim texto As String = String.Empty
        texto = nombre_conductor & a.poner_espacios(0, len_cabecera - long_total - 1) & "[" & matricula_camion & "]"
        a = Nothing
        senseListCtrl.AddItem(New BribeRia.SenseSDK.SensePanelDividerItem("Divider01", texto))


        ' Route state mapping: "0" shows Sin Iniciar, "2" shows Finalizada, and any other value,
        ' including "1", shows Iniciada.
        estado = "Iniciada"
        If estado_ruta = "0" Then
            estado = "Sin Iniciar"
        ElseIf estado_ruta = "2" Then
            estado = "Finalizada"
        End If
        senseListCtrl.AddItem(New BribeRia.SenseSDK.SensePanelDividerItem("Divider02", "-----" & nombre_ruta & "-----[" & estado & "]"))

        dsRecogidasDetalle = New DataSet()
        cn = New SqlCeConnection(connectionString)
        Try
            'Abrimos la conexión con la BBDD
            cn.Open()
            ' The query is parameterised on id_recogida. Any error is swallowed, and the
            ' connection stays open for the incidencias query that follows.
            sql = "select * from recogidas where id=@id"
            daRecogidaDetalle = New SqlCeDataAdapter(sql, cn)
            daRecogidaDetalle.SelectCommand.Parameters.AddWithValue("@id", id_recogida)
            daRecogidaDetalle.Fill(dsRecogidasDetalle, "recogidas")
            'Descargamos los datos
            daRecogidaDetalle = Nothing
        Catch ex As Exception
        End Try
        ' A failed query leaves no table; an empty one then shows "Sin datos de la recogida.".
        dtRecogidaDetalle = If(dsRecogidasDetalle.Tables("recogidas"), New DataTable)
        n_recogidas = dtRecogidaDetalle.Rows.Count

        Try
            ' Reuses the same connection and DataSet. The connection is closed in both the success
            ' and the failure branch.
            sql = "select * from incidencias"
            daRecogidaDetalle = New SqlCeDataAdapter(sql, cn)
            daRecogidaDetalle.Fill(dsRecogidasDetalle, "incidencias")
            'Descargamos los datos
            daRecogidaDetalle = Nothing
            'Cerramos la conexión con la BBDD
            If (cn IsNot Nothing) Then
                If (cn.State <> ConnectionState.Closed) Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        Catch ex As Exception
            If (cn IsNot Nothing) Then
                If (cn.State <> ConnectionState.Closed) Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        End Try
        ' This is Nothing if the incidencias query failed. The incidence combo code below reads it
        ' whenever a recogidas row exists.
        dtRecogidaDetalleIncidencias = dsRecogidasDetalle.Tables("incidencias")
        n_recogidas = dtRecogidaDetalle.Rows.Count
        ' Only the DataSet reference is dropped. The two tables stay reachable through the public
        ' fields.
        dsRecogidasDetalle = Nothing

        If dtRecogidaDetalle.Rows.Count > 0 Then
            ' A single row shows its simogan as a fixed label. With several rows, cbSimogan lists
            ' each row's simogan with the first one selected, and guardar_recogida then takes
            ' simogan from the combo. The remaining fields always come from row 0.
            If dtRecogidaDetalle.Rows.Count = 1 Then
                lblSimogan.Visible = True
                cbSimogan.Visible = False
                lblSimogan.Text = CStr(dtRecogidaDetalle.Rows(0).Item("simogan"))
                simogan = CStr(dtRecogidaDetalle.Rows(0).Item("simogan"))
                txtLitros.Focus()
            Else
                lblSimogan.Visible = False
                cbSimogan.Visible = True
                Me.BackColor = SenseColors.List_Background
                Dim i As Integer
                cbSimogan.Items.Clear()
                For i = 0 To dtRecogidaDetalle.Rows.Count - 1
                    cbSimogan.Items.Add(New BribeRia.SenseSDK.SenseComboControl.Item(CStr(dtRecogidaDetalle.Rows(i).Item("simogan")), dtRecogidaDetalle.Rows(i).Item("simogan")))
                Next i
                simogan = CStr(dtRecogidaDetalle.Rows(0).Item("simogan"))
                cbSimogan.SelectedIndex = 0
                cbSimogan.Focus()
            End If
            ' CStr throws on a DBNull column. Row 0 therefore needs non-null codigo_muestra,
            ' fecha, id_simogan, litros, temperatura and codigo_ruta_impr, or the rest of the load
            ' stops with an exception.
            txtCodMuestra.Text = CStr(dtRecogidaDetalle.Rows(0).Item("codigo_muestra"))
            fecha = CStr(dtRecogidaDetalle.Rows(0).Item("fecha"))
            fecha_imprimir = String.Empty
            hora_minutos_imprimir = String.Empty
            modificada = False
            ' An empty fecha marks a recogida that has never been saved. For a saved one, the
            ' stored fecha and hora become the receipt date and time.
            If fecha <> "" Then
                modificada = True
                fecha_imprimir = CStr(dtRecogidaDetalle.Rows(0).Item("fecha"))
                hora_minutos_imprimir = CStr(dtRecogidaDetalle.Rows(0).Item("hora"))
            End If
            id_simogan = CInt(dtRecogidaDetalle.Rows(0).Item("id_simogan"))
            txtLitros.Text = CStr(dtRecogidaDetalle.Rows(0).Item("litros"))
            txtTemperatura.Text = CStr(dtRecogidaDetalle.Rows(0).Item("temperatura"))
            codigo_ruta_impr_recogida_aux = CStr(dtRecogidaDetalle.Rows(0).Item("codigo_ruta_impr"))

            ' Asks the input method for numeric entry in both fields, alongside the keyboard plane
            ' switching done by the focus handlers.
            SetInputMode(txtLitros, InputMode.Numeric)
            SetInputMode(txtTemperatura, InputMode.Numeric)

            ' The tank boxes were all unchecked earlier, so only the tanks listed here end up
            ' checked. For example, "1,3" checks boxes 1 and 3, while "2" goes through the
            ' single-character branch and checks box 2. Any piece other than "1" to "4", such as
            ' "5" or "12", checks nothing.
            Dim cisternaTexto = CStr(dtRecogidaDetalle.Rows(0).Item("cisterna"))
            If CInt(cisternaTexto.Length) <> 0 Then
                If cisternaTexto.Length > 1 Then
                    Dim pedazos As String()
                    pedazos = cisternaTexto.Split(",")
                    Dim id_pedazo As String
                    For Each id_pedazo In pedazos
                        If id_pedazo = "1" Then
                            chkDeposito1.CheckState = CheckState.Checked
                        End If
                        If id_pedazo = "2" Then
                            chkDeposito2.CheckState = CheckState.Checked
                        End If
                        If id_pedazo = "3" Then
                            chkDeposito3.CheckState = CheckState.Checked
                        End If
                        If id_pedazo = "4" Then
                            chkDeposito4.CheckState = CheckState.Checked
                        End If
                    Next
                Else
                    If cisternaTexto = "1" Then
                        chkDeposito1.CheckState = CheckState.Checked
                    End If
                    If cisternaTexto = "2" Then
                        chkDeposito2.CheckState = CheckState.Checked
                    End If
                    If cisternaTexto = "3" Then
                        chkDeposito3.CheckState = CheckState.Checked
                    End If
                    If cisternaTexto = "4" Then
                        chkDeposito4.CheckState = CheckState.Checked
                    End If
                End If
            End If

            ' A stored "1" means a sample was taken and "0" that none was; these are the values
            ' written at save time. A pickup never saved keeps the box checked.
            If dtRecogidaDetalle.Rows(0).Item("muestra") = "1" Then chkMuestra.CheckState = CheckState.Checked
            If dtRecogidaDetalle.Rows(0).Item("muestra") = "0" Then chkMuestra.CheckState = CheckState.Unchecked
            id_incidencia = CStr(dtRecogidaDetalle.Rows(0).Item("id_incidencia"))
            Dim i_col As Integer = 0
            '*** CARGAMOS EN EL COMBO DE SELECCION DE incidencias ***
            Dim id_col_seleccionado As Integer = 0
            Me.BackColor = SenseColors.List_Background
            cbIncidencias.Items.Clear()
            For i_col = 0 To dtRecogidaDetalleIncidencias.Rows.Count - 1
                If id_incidencia = dtRecogidaDetalleIncidencias.Rows(i_col).Item("id") Then
                    id_col_seleccionado = i_col
                End If
                cbIncidencias.Items.Add(New BribeRia.SenseSDK.SenseComboControl.Item(CStr(dtRecogidaDetalleIncidencias.Rows(i_col).Item("nombre")), dtRecogidaDetalleIncidencias.Rows(i_col).Item("id")))
            Next i_col
            ' The field is reset to the first incidence's id. guardar_recogida ignores it and
            ' reads the current cbIncidencias selection instead.
            id_incidencia = CStr(dtRecogidaDetalleIncidencias.Rows(0).Item("id"))
            cbIncidencias.SelectedIndex = id_col_seleccionado
        Else
            ' With no row for id_recogida, every input is hidden and the list shows "Sin datos de
            ' la recogida.". btnGuardar keeps the visibility set above.
            lblDeposito.Visible = False
            lblSimogan.Visible = False
            cbSimogan.Visible = False
            lblCodMuestra.Visible = False
            txtCodMuestra.Visible = False
            lblLitros.Visible = False
            txtLitros.Visible = False
            lblTemperatura.Visible = False
            txtTemperatura.Visible = False
            lblDepositos.Visible = False
            lbl1.Visible = False
            lbl2.Visible = False
            lbl3.Visible = False
            lbl4.Visible = False
            chkDeposito1.Visible = False
            chkDeposito2.Visible = False
            chkDeposito3.Visible = False
            chkDeposito4.Visible = False
            lblIncidencias.Visible = False
            cbIncidencias.Visible = False
            lblMuestra.Visible = False
            chkMuestra.Visible = False
            btnImprimir.Visible = False
            Dim detalle_item As New MyPanelItem1
            detalle_item.PrimaryText = String.Format("{0}", "Sin datos de la recogida.")
            senseListCtrl.AddItem(detalle_item)
        End If
        senseListCtrl.EndUpdate()
    End Sub
    ''' <summary>
    ''' Proocedemiento que recarga la información de la recogida.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnRecargar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnRecargar.Click
        ' Rereads the database and rebuilds the whole screen. Any unsaved edits in the fields are
        ' lost.
        cargar_recogida_detalle()
    End Sub
    ''' <summary>
    ''' Proocedemiento que carga la información de los trasvases pendientes de la ruta.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnTrasvase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnTrasvase.Click
        ' The trasvase screen reloads only when it has loaded before; otherwise its own first load
        ' runs when it is created.
        _ObjFormTrasvase = frmTrasvase.GetInstance
        If formTrasvaseCargado = True Then
            _ObjFormTrasvase.cargar_trasvase()
        End If
        _ObjFormTrasvase.Show()
    End Sub
    ''' <summary>
    ''' Proocedemiento que carga la información para imprimir. Impresión de la ruta del dia.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnImprimir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnImprimir.Click
        ' cargar_informe runs only when formRecogidasCargado is True, before the informe screen is
        ' shown.
        _ObjFormInformeRuta = frmInformeRuta.GetInstance
        If formRecogidasCargado = True Then
            _ObjFormInformeRuta.cargar_informe()
        End If
        _ObjFormInformeRuta.Show()
    End Sub
    ''' <summary>
    ''' Proocedemiento que actualiza todas las modificaciones de datos pendientes.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnActualizar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnActualizar.Click
        If SenseMessageBox.Show("¿Desea forzar una actualización de datos?. Pulse OK y el proceso comenzará en cuanto sea posible.", "Actualizar Datos", SenseMessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.OK Then
            Dim dataReader As SqlCeDataReader
            cn = New SqlCeConnection(connectionString)
            ' An unsent bandeja_salida row whose variables contain actualizacion_manual counts as
            ' a pending manual request. A new request is queued only when no such row exists, so
            ' repeated taps add no duplicates.
            sql = "select * from bandeja_salida where enviado=0 and variables like '%actualizacion_manual%'"
            Try
                cn.Open()
                cm = New SqlCeCommand(sql, cn)
                dataReader = cm.ExecuteReader()
                cm = Nothing
                If Not dataReader.Read() Then
                    ' The query string carries accion, imei and the device time in dd/MM/yyyy
                    ' HH:mm:ss format. funciones.guardar_bandeja_salida stores it for later
                    ' sending.
                    Dim datosVariables As String = "?accion=actualizacion_manual&imei=" & imei & "&fecha_dispositivo=" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
                    Dim a As New funciones
                    a.guardar_bandeja_salida(datosVariables)
                    a = Nothing
                Else
                    SenseMessageBox.Show("Ya hay una solicitud de actualización pendiente. Espere a que concluya la solicitud anterior.", "Actualizar Datos", SenseMessageBoxButtons.OK)
                End If
                ' The reader and connection are closed on both paths. Any error is swallowed
                ' without a message, and in that case nothing is queued.
                If dataReader IsNot Nothing Then
                    If Not dataReader.IsClosed Then
                        dataReader.Close()
                    End If
                    dataReader = Nothing
                End If
                If (cn IsNot Nothing) Then
                    If (cn.State <> ConnectionState.Closed) Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            Catch ex As Exception
                If dataReader IsNot Nothing Then
                    If Not dataReader.IsClosed Then
                        dataReader.Close()
                    End If
                    dataReader = Nothing
                End If
                If (cn IsNot Nothing) Then
                    If (cn.State <> ConnectionState.Closed) Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Proocedemiento que realiza el cierre de sesión.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnCerrarSesion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnCerrarSesion.Click
        If SenseMessageBox.Show("Está a punto de cerrar su sesión de trabajo.¿Está usted seguro?", "Cerrar Sesión", SenseMessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.OK Then
            ' Reloads and shows the inicio screen. This form is neither hidden nor disposed here.
            _ObjFormInicio = frmInicio.GetInstance
            _ObjFormInicio.cargar_inicio()
            _ObjFormInicio.Show()
        End If
    End Sub
    ''' <summary>
    ''' Proocedemiento que realiza el cierre la aplicación.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnSalir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnSalir.Click
        If SenseMessageBox.Show("Está a punto de salir de la aplicación y de apagar el terminal.¿Está usted seguro?", "Cerrar Aplicación", SenseMessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.OK Then
            'Guardamos el registro de la app
            Dim datosVariables As String = "?accion=apagar_app&imei=" & imei & "&fecha_dispositivo=" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
            Dim a As New funciones
            a.guardar_bandeja_salida(datosVariables)
            a = Nothing

            'Apagamos el terminal
            Try
                ' Shutdown is started without waiting for it. A failure to start is ignored, and
                ' the controls are still disposed and the application still exits.
                Dim proceso = New System.Diagnostics.Process()
                Dim pInfo As New System.Diagnostics.ProcessStartInfo()
                pInfo.FileName = "\windows\shutdown.exe"
                pInfo.Arguments = ""
                proceso.StartInfo = pInfo
                proceso.Start()
            Catch ex As Exception
            End Try
            senseListCtrl.Dispose()
            lbl1.Dispose()
            lbl2.Dispose()
            lbl3.Dispose()
            lbl4.Dispose()
            lblDeposito.Dispose()
            lblDepositos.Dispose()
            lblMuestra.Dispose()
            lblLitros.Dispose()
            lblSimogan.Dispose()
            lblIncidencias.Dispose()
            lblTemperatura.Dispose()
            lblCodMuestra.Dispose()

            btnGuardar.Dispose()
            btnImprimir.Dispose()
            cbSimogan.Dispose()
            cbIncidencias.Dispose()

            chkDeposito1.Dispose()
            chkDeposito2.Dispose()
            chkDeposito3.Dispose()
            chkDeposito4.Dispose()
            chkMuestra.Dispose()

            txtLitros.Dispose()
            txtTemperatura.Dispose()
            txtCodMuestra.Dispose()
            Application.Exit()
        End If
    End Sub
    ''' <summary>
    ''' Proocedemiento que oculta esta ventana y vuelve a la anterior.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnVolver_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnVolver.Click
        ' Restores the Normal keyboard plane before hiding, so a numeric plane chosen in txtLitros
        ' or txtTemperatura does not carry over to the previous screen.
        teclado_normal()
        Me.Hide()
    End Sub
    ''' <summary>
    ''' Proocedemiento que realiza la impresión.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnImprimir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImprimir.Click
        'Actualizamos la fecha/hora.
        Dim path = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)

        'Localizamos la posición del último separador de directorio.
        Dim v_pos_barra = path.LastIndexOf(IO.Path.DirectorySeparatorChar)

        ' Drops the last folder. For example, a folder "\A\B\C" gives dirAplicacion "\A\B", and
        ' the program started is "\A\B\gTimeSync\gTimeSync.exe". A path with no separator makes
        ' LastIndexOf return -1, and Substring then throws outside the Try.
        Dim dirAplicacion = path.Substring(0, v_pos_barra)
        Try
            Dim proceso_hora = New System.Diagnostics.Process()
            Dim pInfo As New System.Diagnostics.ProcessStartInfo()
            pInfo.FileName = dirAplicacion & "\gTimeSync\gTimeSync.exe"
            pInfo.Arguments = "-u"
            proceso_hora.StartInfo = pInfo
            ' Start does not wait for the program to finish, so the save below may take its
            ' timestamps before the clock has been updated.
            proceso_hora.Start()
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Catch ex As Exception
            'Si hubiera error obteniendo la hora de la aplicación, no la actualizamos.
        End Try
        ' "1" selects save-and-print in guardar_recogida.
        guardar_recogida("1")
    End Sub
    ''' <summary>
    ''' Proocedemiento que realiza el guardado.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnGuardar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGuardar.Click
        'Actualizamos la fecha/hora.
        Dim path = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)

        'Localizamos la posición del último separador de directorio.
        Dim v_pos_barra = path.LastIndexOf(IO.Path.DirectorySeparatorChar)

        Dim dirAplicacion = path.Substring(0, v_pos_barra)
        Try
            Dim proceso_hora = New System.Diagnostics.Process()
            Dim pInfo As New System.Diagnostics.ProcessStartInfo()
            pInfo.FileName = dirAplicacion & "\gTimeSync\gTimeSync.exe"
            pInfo.Arguments = "-u"
            proceso_hora.StartInfo = pInfo
            proceso_hora.Start()
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Catch ex As Exception
            'Si hubiera error obteniendo la hora de la aplicación, no la actualizamos.
        End Try
        ' "0" selects save only, with no receipt.
        guardar_recogida("0")
    End Sub
    ''' <summary>
    ''' Proocedemiento que guarda la información de la recogida.
    ''' 1.- Guardar e imprimir.
    ''' 0.- Sólo guardar.
    ''' </summary>
    ''' <param name="tipo_guardado"></param>
    ''' <remarks></remarks>
    Private Sub guardar_recogida(ByVal tipo_guardado As String)
        ' Text inserted into the validation and confirmation messages. It is empty for save-only,
        ' giving for example "¿Está seguro de guardar la recogida?".
        Dim txt_print_save As String = " e imprimir"
        If tipo_guardado = "0" Then txt_print_save = ""
        Dim titulo_guardar As String = "Información"

        id_incidencia = CStr(cbIncidencias.SelectedValue)
        ' cbSimogan is visible only when several recogidas rows were loaded. Otherwise simogan
        ' keeps the value set during the load.
        If cbSimogan.Visible = True Then
            simogan = CStr(cbSimogan.SelectedValue)
        End If

        Dim mensaje_guardar As String = String.Empty
        Dim titulo_guardar_error As String = "Dato no valido"
        Dim litros As String = String.Empty
        Dim temperatura_txt As String = String.Empty

        ' Validation applies only to incidence "1". For any other incidence, litros and
        ' temperatura_txt stay empty and are saved and printed that way.
        If id_incidencia = "1" Then
            'Comprobamos que los datos de temperatura y litros son numericos,
            Dim re As New Regex("^\d+([.,]{1}\d{1,2})?$") 'Sólo acepta números. Máximo 2 decimales
            Dim toCheckLitros As Match = Nothing
            Dim toCheckTemperatura As Match = Nothing
            codigo_muestra = txtCodMuestra.Text.Trim
            txtCodMuestra.Text = codigo_muestra
            litros = txtLitros.Text.Trim
            txtLitros.Text = litros
            temperatura_txt = txtTemperatura.Text.Trim
            If temperatura_txt Is Nothing Then temperatura_txt = String.Empty
            txtTemperatura.Text = temperatura_txt

            Try
                toCheckLitros = re.Match(litros)
                toCheckTemperatura = re.Match(temperatura_txt)
            Catch ex As Exception
            End Try

            ' Temperature is optional and is checked only when it was entered. Litres, by
            ' contrast, must be present and valid.
            If temperatura_txt <> String.Empty And temperatura_txt <> Nothing Then 'Comprobamos que la temperatura esta rellena.
                If Not toCheckTemperatura.Success Then
                    SenseMessageBox.Show("El dato de temperatura es incorrecto, por favor corrijalo antes de guardar" & txt_print_save & " la recogida.", titulo_guardar_error, SenseMessageBoxButtons.OK)
                    txtTemperatura.Focus()
                    Exit Sub
                End If
            End If
            If litros = String.Empty Then
                SenseMessageBox.Show("El dato de los litros está vacio, por favor corrijalo antes de guardar" & txt_print_save & " la recogida.", titulo_guardar_error, SenseMessageBoxButtons.OK)
                txtLitros.Focus()
                Exit Sub
            End If
            If Not toCheckLitros.Success Then
                SenseMessageBox.Show("El dato de los litros es incorrecto, por favor corrijalo antes de guardar" & txt_print_save & " la recogida.", titulo_guardar_error, SenseMessageBoxButtons.OK)
                txtLitros.Focus()
                Exit Sub
            End If

            'Revisamos si es obligatorio introducir al menos un deposito
            If chkDeposito1.Checked = False And chkDeposito2.Checked = False And chkDeposito3.Checked = False And chkDeposito4.Checked = False Then
                SenseMessageBox.Show("Es obligatorio seleccionar al menos un deposito.", titulo_guardar_error, SenseMessageBoxButtons.OK)
                chkDeposito1.Focus()
                Exit Sub
            End If
        End If

        mensaje_guardar = "¿Está seguro de guardar" & txt_print_save & " la recogida?"
        titulo_guardar = "Información"
        If SenseMessageBox.Show(mensaje_guardar, titulo_guardar, SenseMessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.OK Then
            Dim a As New funciones
            ' fecha is dd/MM/yyyy, fecha_dispositivo adds HH:mm, and hora and minutos are two
            ' digits each. modificada was fixed at load time and is not changed by this save.
            fecha = DateTime.Now.ToString("dd/MM/yyyy")
            fecha_dispositivo = DateTime.Now.ToString("dd/MM/yyyy HH:mm")
            hora = DateTime.Now.ToString("HH")
            minutos = DateTime.Now.ToString("mm")

            '  Buscamos que depositos han sido seleccionados.
            cad_depositos = String.Empty
            If chkDeposito1.Checked = True Then cad_depositos = "1"
            If chkDeposito2.Checked = True Then
                If cad_depositos <> "" Then
                    cad_depositos += ",2"
                Else
                    cad_depositos = "2"
                End If
            End If
            If chkDeposito3.Checked = True Then
                If cad_depositos <> "" Then
                    cad_depositos += ",3"
                Else
                    cad_depositos = "3"
                End If
            End If
            If chkDeposito4.Checked = True Then
                If cad_depositos <> "" Then
                    cad_depositos += ",4"
                Else
                    cad_depositos = "4"
                End If
            End If

            muestra = "0"
            ' muestra goes to the database as "1" or "0". muestra_recogida, "S" or "N", goes on
            ' the receipt line.
            muestra_recogida = "N"
            If chkMuestra.Checked = True Then
                muestra = "1"
                muestra_recogida = "S"
            End If
            ' cbIncidencias.SelectedText is passed alongside id_incidencia. The Boolean result
            ' alone decides the success and failure messages below.
            respuesta_accion = a.guardar_recogida(codigo_ganadero, simogan, fecha, hora, litros, muestra, n_recogidas, id_conductor, fecha_dispositivo, minutos, temperatura_txt, id_incidencia, cad_depositos, imei, id_simogan, modificada, id_recogida, cbIncidencias.SelectedText, codigo_muestra)
            If respuesta_accion = True Then
                mensaje_guardar = "Los datos se han guardado correctamente. A continuación se imprimira el comprobante."
                ' The print path reads the receipt data in three steps over one connection. A step
                ' that fails leaves its values empty, and the receipt is still attempted.
                If tipo_guardado = "1" Then
                    SenseMessageBox.Show(mensaje_guardar, titulo_guardar, SenseMessageBoxButtons.OK)

                    'Comprobamos las caracteristicas del comprador. Si no se pueden leer, quedan sin contenido.
                    '1.- DATOS REFERENTES AL COMPRADOR.
                    cn = New SqlCeConnection(connectionString)
                    sql = "select nombre_comprador, cif_comprador, registro_comprador, matricula_camion, remolque_camion from inicios_sesion where id_conductor=@id_conductor"
                    Dim dataReader As SqlCeDataReader
                    Try
                        cn.Open()
                        cm = New SqlCeCommand(sql, cn)
                        cm.Parameters.AddWithValue("@id_conductor", id_conductor)
                        dataReader = cm.ExecuteReader()
                        cm = Nothing
                        ' The result of Read is not checked. When no inicios_sesion row matches,
                        ' reading the first column throws, and the Catch empties the buyer and
                        ' truck values.
                        dataReader.Read()
                        nombre_comprador = dataReader("nombre_comprador").ToString()
                        cif_comprador = dataReader("cif_comprador").ToString()
                        registro_comprador = dataReader("registro_comprador").ToString()
                        matricula_camion_imprimir = dataReader("matricula_camion").ToString()
                        remolque_camion = dataReader("remolque_camion").ToString()
                        If dataReader IsNot Nothing Then
                            If Not dataReader.IsClosed Then
                                dataReader.Close()
                            End If
                        End If
                    Catch ex As Exception
                        nombre_comprador = String.Empty
                        cif_comprador = String.Empty
                        registro_comprador = String.Empty
                        matricula_camion_imprimir = String.Empty
                        remolque_camion = String.Empty
                        If dataReader IsNot Nothing Then
                            If Not dataReader.IsClosed Then
                                dataReader.Close()
                            End If
                        End If
                    End Try
                    '2.- NUMERO DE RUTA EN EL QUE SE ESTA HACIENDO LA RECOGIDA.
                    Dim codigo_ruta_impr As String = String.Empty
                    ' Reuses the connection opened for the buyer query. If that Open failed, this
                    ' command fails too and codigo_ruta_impr stays empty.
                    sql = "select codigo_impr from rutas where codigo=@codigo"
                    Try
                        cm = New SqlCeCommand(sql, cn)
                        cm.Parameters.AddWithValue("@codigo", codigo_ruta)
                        dataReader = cm.ExecuteReader()
                        cm = Nothing
                        dataReader.Read()
                        codigo_ruta_impr = CStr(dataReader("codigo_impr"))
                        If dataReader IsNot Nothing Then
                            If Not dataReader.IsClosed Then
                                dataReader.Close()
                            End If
                        End If
                    Catch ex As Exception
                        codigo_ruta_impr = String.Empty
                        If dataReader IsNot Nothing Then
                            If Not dataReader.IsClosed Then
                                dataReader.Close()
                            End If
                        End If
                    End Try

                    '3.- DATOS REFERENTES AL GANADERO
                    sql = "select nombre, cif from ganaderos where codigo=@codigo and codigo_ruta=@codigo_ruta"
                    Try
                        cm = New SqlCeCommand(sql, cn)
                        cm.Parameters.AddWithValue("@codigo", codigo_ganadero)
                        cm.Parameters.AddWithValue("@codigo_ruta", codigo_ruta)
                        dataReader = cm.ExecuteReader()
                        cm = Nothing
                        dataReader.Read()
                        ' This replaces nombre_ganadero with the ganaderos value, or with an empty
                        ' string on failure. That also changes the title shown by the next
                        ' cargar_recogida_detalle.
                        nombre_ganadero = CStr(dataReader("nombre"))
                        cif_ganadero = CStr(dataReader("cif"))
                        If dataReader IsNot Nothing Then
                            If Not dataReader.IsClosed Then
                                dataReader.Close()
                            End If
                            dataReader = Nothing
                        End If
                        ' The connection is closed only after the third query, whichever branch
                        ' runs.
                        If (cn IsNot Nothing) Then
                            If (cn.State <> ConnectionState.Closed) Then
                                cn.Close()
                            End If
                            cn = Nothing
                        End If
                    Catch ex As Exception
                        nombre_ganadero = String.Empty
                        cif_ganadero = String.Empty
                        If dataReader IsNot Nothing Then
                            If Not dataReader.IsClosed Then
                                dataReader.Close()
                            End If
                            dataReader = Nothing
                        End If
                        If (cn IsNot Nothing) Then
                            If (cn.State <> ConnectionState.Closed) Then
                                cn.Close()
                            End If
                            cn = Nothing
                        End If
                    End Try

                    Dim longitud_litros As Integer = litros.ToString.Length
                    Dim longitud_temperatura As Integer = temperatura_txt.ToString.Length

                    'LITROS --> max 4.2(4) 1234,56 = 7
                    'TEMPER --> max 5(2) -12,3 = 5
                    If id_incidencia = "1" Then
                        ' Decimal points become commas. For example, litros "1234.5" (length 6),
                        ' temperature "4.2" (length 3) and a checked sample build "1234,5" +
                        ' poner_espacios(6, 9) + "4,2" + poner_espacios(3, 14) + "S".
                        cad_litros_temperatura_muestra = litros.ToString.Replace(".", ",") & a.poner_espacios(longitud_litros, 9) & temperatura_txt.ToString.Replace(".", ",") & a.poner_espacios(longitud_temperatura, 14) & muestra_recogida
                    Else
                        ' For any incidence other than "1", the line shows a fixed "   0" followed
                        ' by the selected incidence text.
                        cad_litros_temperatura_muestra = "   0" & "  " & "--INCIDENCIA: " & cbIncidencias.SelectedText
                    End If

                    Dim cl_impr As New funcionesImprimir
                    ' A first-time save prints the current date and time. For example, hora "09"
                    ' and minutos "05" give "09:05". A previously saved recogida keeps the date
                    ' and time loaded from its row.
                    If modificada = False Then
                        fecha_imprimir = fecha
                        hora_minutos_imprimir = hora & ":" & minutos
                    End If
                    'Si la recogida no pertenece a la ruta principal, entonces la imprimimos con las caracteristicas de la ruta principal.
                    If codigo_ruta = "0" Then
                        codigo_ruta_impr = codigo_ruta_impr_recogida_aux
                    End If

                    ' On success, a 5-second timer starts, and its Tick prints the same receipt
                    ' again before navigating away. On failure, the form stays open; pressing
                    ' Imprimir again repeats the whole save before printing.
                    If cl_impr.imprimir_comprobante(nombre_comprador, cif_comprador, registro_comprador, codigo_ruta_impr, fecha_imprimir, hora_minutos_imprimir, matricula_camion_imprimir, remolque_camion, codigo_ganadero, nombre_ganadero, cif_ganadero, simogan, cad_litros_temperatura_muestra, cad_depositos, codigo_muestra) = True Then
                        tmrTickerImprimir = New Timer
                        tmrTickerImprimir.Interval = 5000
                        tmrTickerImprimir.Enabled = True
                    Else
                        SenseMessageBox.Show("Ha ocurrido un error al intentar imprimir el comprobante. Antes de volver a imprimir el comprobante asegurese de tener la impresora encendida y conectada.", "Error de impresión", SenseMessageBoxButtons.OK)
                    End If
                    cl_impr = Nothing
                Else
                    mensaje_guardar = "Los datos se han guardado correctamente."
                    ' Save-only goes straight to comprobar_num_recogidas, which hides this form.
                    SenseMessageBox.Show(mensaje_guardar, titulo_guardar, SenseMessageBoxButtons.OK)
                    comprobar_num_recogidas()
                End If
            Else
                SenseMessageBox.Show("No se pudo guardar los datos de la recogida.", "ERROR", SenseMessageBoxButtons.OK)
            End If
            a = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Proocedemiento que limpia la lista al cerrar.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmRecogidaDetalle_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Runs before Closed disposes the controls, so the list is emptied while it is still
        ' valid.
        senseListCtrl.Clear()
    End Sub
    ''' <summary>
    ''' Proocedemiento que libera los controles.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmRecogidaDetalle_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Disposes the child controls once the form has closed. After that, IsNothing reports
        ' True, and GetInstance builds a new form.
        senseListCtrl.Dispose()
        lbl1.Dispose()
        lbl2.Dispose()
        lbl3.Dispose()
        lbl4.Dispose()
        lblDeposito.Dispose()
        lblDepositos.Dispose()
        lblMuestra.Dispose()
        lblLitros.Dispose()
        lblSimogan.Dispose()
        lblIncidencias.Dispose()
        lblTemperatura.Dispose()
        lblCodMuestra.Dispose()

        btnGuardar.Dispose()
        btnImprimir.Dispose()
        cbSimogan.Dispose()
        cbIncidencias.Dispose()

        chkDeposito1.Dispose()
        chkDeposito2.Dispose()
        chkDeposito3.Dispose()
        chkDeposito4.Dispose()
        chkMuestra.Dispose()

        txtLitros.Dispose()
        txtTemperatura.Dispose()
        txtCodMuestra.Dispose()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado normal.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnGuardar_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGuardar.GotFocus
        teclado_normal()
    End Sub
    ''' <summary>
    ''' Proocedemiento que guarda la recogida.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnGuardar_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnGuardar.KeyPress
        ' Enter, character code 13, on the focused button saves directly. Unlike the Click
        ' handler, this path does not start the clock update first.
        If Asc(e.KeyChar) = 13 Then
            guardar_recogida("0")
        End If
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado normal.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnImprimir_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImprimir.GotFocus
        teclado_normal()
    End Sub
    ''' <summary>
    ''' Proocedemiento que imprime.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnImprimir_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnImprimir.KeyPress
        If Asc(e.KeyChar) = 13 Then
            guardar_recogida("1")
        End If
    End Sub
    ''' <summary>
    ''' Proocedemiento que trata de imprimir.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub tmrTickerImprimir_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrTickerImprimir.Tick
        ' Disabling the timer first makes each Tick print only once. There is no automatic retry
        ' after a failed print.
        tmrTickerImprimir.Enabled = False
        Dim cl_impr As New funcionesImprimir

        If modificada = False Then
            fecha_imprimir = fecha
            hora_minutos_imprimir = hora & ":" & minutos
        End If
        'Si la recogida no pertenece a la ruta principal, entonces la imprimimos con las caracteristicas de la ruta principal.
        If codigo_ruta = "0" Then
            ' The second print uses codigo_impr_ruta, not the codigo_ruta_impr local of
            ' guardar_recogida. When codigo_ruta is "0", it is replaced by the row's own print
            ' code.
            codigo_impr_ruta = codigo_ruta_impr_recogida_aux
        End If

        ' Only a successful second print moves on through comprobar_num_recogidas. After a
        ' failure, the form stays open with the message shown.
        If cl_impr.imprimir_comprobante(nombre_comprador, cif_comprador, registro_comprador, codigo_impr_ruta, fecha_imprimir, hora_minutos_imprimir, matricula_camion_imprimir, remolque_camion, codigo_ganadero, nombre_ganadero, cif_ganadero, simogan, cad_litros_temperatura_muestra, cad_depositos, codigo_muestra) = True Then
            cl_impr = Nothing
            comprobar_num_recogidas()
        Else
            cl_impr = Nothing
            SenseMessageBox.Show("Ha ocurrido un error al intentar imprimir el comprobante. Antes de volver a imprimir el comprobante asegurese de tener la impresora encendida y conectada.", "Error de impresión", SenseMessageBoxButtons.OK)
        End If
    End Sub
    ''' <summary>
    ''' Proocedemiento que comprueba el numero de recogidas.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub comprobar_num_recogidas()
        ' Marks the route as started if needed, then picks the next screen from the count of
        ' pending recogidas on the route.
        Dim dtRecogidasPendientes As DataTable
        cn = New SqlCeConnection(connectionString)
        'Actualizamos el estado de la ruta.
        If estado_ruta = "0" Then
            Try
                'Abrimos la conexión con la BBDD
                cn.Open()
                sql = "update rutas set estado=1 where codigo=@codigo"
                cm = New SqlCeCommand(sql, cn)
                cm.Parameters.AddWithValue("@codigo", codigo_ruta)
                cm.ExecuteNonQuery()
                cm = Nothing
                estado_ruta = "1"
            Catch ex As Exception
            End Try
        End If
        dsRecogidasDetalle = New DataSet()
        Try
            ' Pending means a recogidas row with estado '0' whose ganadero belongs to codigo_ruta.
            sql = "select recogidas.id, ganaderos.codigo, ganaderos.nombre, recogidas.estado, recogidas.simogan from recogidas inner join ganaderos on recogidas.codigo_ganadero=ganaderos.codigo where ganaderos.codigo_ruta=@codigo_ruta and recogidas.estado='0'"
            daRecogidaDetalle = New SqlCeDataAdapter(sql, cn)
            daRecogidaDetalle.SelectCommand.Parameters.AddWithValue("@codigo_ruta", codigo_ruta)
            daRecogidaDetalle.Fill(dsRecogidasDetalle, "recogidas_pendientes")
            'Descargamos los datos
            daRecogidaDetalle = Nothing
            'Cerramos la conexión con la BBDD
            If (cn IsNot Nothing) Then
                If (cn.State <> ConnectionState.Closed) Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        Catch ex As Exception
            If (cn IsNot Nothing) Then
                If (cn.State <> ConnectionState.Closed) Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        End Try
        dtRecogidasPendientes = If(dsRecogidasDetalle.Tables("recogidas_pendientes"), New DataTable)
        ' When the query failed, the empty table makes the count zero, and the routes list is
        ' shown. For example, 0 pending rows open frmRutas, while 3 open frmRecogidas. This form
        ' is hidden in both cases.
        If dtRecogidasPendientes.Rows.Count = 0 Then
            _ObjFormRutas = frmRutas.GetInstance
            If formRutasCargado = True Then
                _ObjFormRutas.cargaRutas()
            End If
            _ObjFormRutas.Show()
            Me.Hide()
        Else
            _ObjFormRecogidas = frmRecogidas.GetInstance
            If formRecogidasCargado = True Then
                _ObjFormRecogidas.cargar_recogidas()
            End If
            _ObjFormRecogidas.Show()
            Me.Hide()
        End If
        dtRecogidasPendientes = Nothing
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado numerico.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtTemperatura_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTemperatura.Click
        ' Clicking, any key release and gaining focus all request the numeric plane, so it comes
        ' back after another handler has set Normal. teclado_numerico switches only from the
        ' Normal plane.
        teclado_numerico()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado numerico.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtTemperatura_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtTemperatura.KeyUp
        teclado_numerico()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado numerico.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtTemperatura_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTemperatura.GotFocus
        teclado_numerico()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado normal.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtTemperatura_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTemperatura.LostFocus
        ' Leaving the field restores the Normal plane for the controls that follow.
        teclado_normal()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado numerico.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtLitros_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLitros.Click
        ' Same numeric plane handling as txtTemperatura, for the litres field.
        teclado_numerico()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado numerico.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtLitros_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtLitros.KeyUp
        teclado_numerico()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado numerico.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtLitros_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLitros.GotFocus
        teclado_numerico()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado normal.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtLitros_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLitros.LostFocus
        teclado_normal()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado normal.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub teclado_normal()
        Try
            ' Any plane other than Normal is reset to Normal. Errors are ignored, so a device without
            ' this keyboard API still works.
            If CN50KeyboardPlane.GetCurrentPlane() <> CN50KeyboardPlane.KeyBoardPlanes.Normal Then
                CN50KeyboardPlane.KeyBoardPlane = CN50KeyboardPlane.KeyBoardPlanes.Normal
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado numerico.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub teclado_numerico()
        Try
            ' The switch to SP1 happens only from Normal; any other active plane is left as
            ' it is.
            If CN50KeyboardPlane.GetCurrentPlane() = CN50KeyboardPlane.KeyBoardPlanes.Normal Then
                CN50KeyboardPlane.KeyBoardPlane = CN50KeyboardPlane.KeyBoardPlanes.SP1
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado normal.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cbIncidencias_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbIncidencias.GotFocus
        ' Non-numeric controls restore the Normal plane when they gain focus, undoing the numeric
        ' plane left by the litres or temperature fields.
        teclado_normal()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado normal.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cbSimogan_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbSimogan.GotFocus
        teclado_normal()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado normal.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub chkDeposito1_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDeposito1.GotFocus
        teclado_normal()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado normal.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub chkDeposito2_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDeposito2.GotFocus
        teclado_normal()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado normal.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub chkDeposito3_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDeposito3.GotFocus
        teclado_normal()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado normal.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub chkDeposito4_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDeposito4.GotFocus
        teclado_normal()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado normal.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub chkMuestra_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMuestra.Click
        ' Clicking the checkbox also restores the Normal plane, not only gaining focus.
        teclado_normal()
    End Sub
    ''' <summary>
    ''' Proocedemiento que coloca el teclado normal.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub chkMuestra_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMuestra.GotFocus
        teclado_normal()
    End Sub
    ''' <summary>
    ''' Proocedemiento que realiza el cierre de recogida.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnCerrarRecogida_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnCerrarRecogida.Click

        If SenseMessageBox.Show("Esta apunto de hacer el cierre de recogida. ¿Está usted seguro?", "Cierre Recogida", SenseMessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.OK Then
            ' The wait cursor is reset to Default in both result branches before any message is
            ' shown.
            Cursor.Current = Cursors.WaitCursor
            '1.- Guardamos en BBDD la información EN TODO CASO ( Guardado correcto o no ). EN EL CASO DE SUPERARSE EL LIMITE O ALGUN TIPO DE ERROR DEL SERVIDOR,
            'LA FECHA ESTARA RELLENA PERO NO HABRA SIDO GUARDADA EN EL SERVIDOR. (OPCIONALMENTE SE PODRÁ APORTAR INFORMACION EN EL PROXIMO INICIO DE SESION._llamada a limpiar limites).
            Dim a As New funciones
            Dim titulo_mensaje As String = "Información"
            ' These locals hide the respuesta_accion and fecha fields, so closing the route leaves
            ' the print date and the last save result untouched.
            Dim respuesta_accion As Boolean = False
            Dim fecha As String = DateTime.Now.ToString("dd/MM/yyyy HH:mm")
            ' Sends codigo_ruta, id_conductor and the current dd/MM/yyyy HH:mm time to
            ' funciones.guardar_fin_ruta. Only a True result leads to the routes list; otherwise
            ' the form stays open.
            respuesta_accion = a.guardar_fin_ruta(codigo_ruta, id_conductor, fecha)
            a = Nothing
            If respuesta_accion = True Then
                Cursor.Current = Cursors.Default
                SenseMessageBox.Show("El cierre de recogida se ha hecho correctamente.", titulo_mensaje, SenseMessageBoxButtons.OK)
                _ObjFormRutas = frmRutas.GetInstance
                If formRutasCargado = True Then
                    _ObjFormRutas.cargaRutas()
                End If
                _ObjFormRutas.Show()
                Me.Hide()
            Else
                Cursor.Current = Cursors.Default
                SenseMessageBox.Show("El cierre de recogida NO se ha realizado.", "ERROR", SenseMessageBoxButtons.OK)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Función que cambia la constante de modal.
    ''' </summary>
    ''' <returns>False.</returns>
    ''' <remarks></remarks>
    Public Function cambiar_modal_abierto() As Boolean
        ' Each call flips modal_abierto, so two calls in a row restore its earlier value. The
        ' function has no Return statement, so it returns the Boolean default.
        If modal_abierto = True Then
            modal_abierto = False
        Else
            modal_abierto = True
        End If
    End Function

End Class
