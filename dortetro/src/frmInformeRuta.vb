' Shows a route report on a single shared form instance and prints it on request. GetInstance
' creates the form only when there is none or the last one was disposed. KillInstance disposes the
' form and clears the shared slot. On load, cargar_informe reads this device's milk collections
' and transfers from the local SQL Server CE database, adds one list line per non-zero entry to
' senseListCtrl, and ends with totals. The print menu reads buyer, driver and truck details from
' inicios_sesion and passes them to funcionesImprimir. The back menu only hides the form, so the
' instance and its list stay alive until disposed.
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Forms
Imports System.Threading
Imports BribeRia.SenseSDK
Imports System.Data.SqlServerCe
Imports System.Security.Cryptography
Imports System.Text
Imports tecladoNumericoIntermec

Public Partial Class frmInformeRuta
    ''' <summary>
    ''' The one form handed out by GetInstance. It stays set after the form is disposed, so
    ''' IsNothing also checks IsDisposed.
    ''' </summary>
    Private Shared _ObjSingleton As frmInformeRuta = Nothing
    ''' <summary>
    ''' Exists only while GetInstance is creating an instance; it is closed and set back to Nothing
    ''' right after.
    ''' </summary>
    Private Shared _Mutex As System.Threading.Mutex = Nothing

    Public Event FormularioSingletonCerradoPorElUsuario(ByVal sender As Object, ByVal ev As EventArgs)
    ''' <summary>
    ''' True when no form was ever built or the held form has been disposed. In both cases
    ''' GetInstance will build a new one.
    ''' </summary>
    Public Shared ReadOnly Property IsNothing() As Boolean
        Get
            Dim ReturnValue As Boolean = False
            If _ObjSingleton Is Nothing Then
                ReturnValue = True
            Else
                If _ObjSingleton.IsDisposed Then
                    ReturnValue = True
                End If
            End If
            Return ReturnValue
        End Get
    End Property
    ''' <summary>
    ''' Checks IsNothing once before taking the mutex and again after, so a new form is built only
    ''' if the slot is still empty. The returned form is brought to the front whether it is new or
    ''' reused.
    ''' </summary>
    Public Shared ReadOnly Property GetInstance() As frmInformeRuta
        Get
            Try
                If frmInformeRuta.IsNothing Then
                    If _Mutex Is Nothing Then
                        _Mutex = New System.Threading.Mutex
                    End If

                    _Mutex.WaitOne()

                    If frmInformeRuta.IsNothing Then
                        _ObjSingleton = New frmInformeRuta
                    End If

                    _Mutex.ReleaseMutex()
                    If Not _Mutex Is Nothing Then
                        _Mutex.Close()
                        _Mutex = Nothing
                    End If
                End If
            Catch ex As Exception
            End Try
            _ObjSingleton.BringToFront()
            Return _ObjSingleton
        End Get
    End Property
    ''' <summary>
    ''' Dropping the form reference after Dispose makes the next GetInstance build a fresh form
    ''' instead of reusing a disposed one.
    ''' </summary>
    Public Shared Sub KillInstance()
        Try
            If Not _Mutex Is Nothing Then
                _Mutex = Nothing
            End If
            If Not _ObjSingleton Is Nothing Then
                If TypeOf _ObjSingleton Is IDisposable Then
                    CType(_ObjSingleton, IDisposable).Dispose()
                End If
                _ObjSingleton = Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' The list control is disposed only here, after Closing has already emptied it, so its items
    ''' are released before the control itself.
    ''' </summary>
    Private Sub frmInformeRuta_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed

        Me.senseListCtrl.Dispose()

    End Sub
    ''' <summary>
    ''' Empties the list before the form goes away; Closed then disposes the control.
    ''' </summary>
    Private Sub frmInformeRuta_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Me.senseListCtrl.Clear()
    End Sub
    ''' <summary>
    ''' Sets the shared flag Variables.formInformeCargado and fills the list as soon as the form
    ''' first loads.
    ''' </summary>
    Private Sub frmInformeRuta_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Variables.formInformeCargado = True
        cargar_informe()


    End Sub
    ''' <summary>
    ''' Connection and command objects shared by cargar_informe and the print handler. Each method
    ''' opens its own connection, then closes it and sets it to Nothing.
    ''' </summary>
    Private sql As String
    Public cn As SqlCeConnection
    Public cm As SqlCeCommand
    Private daInformeRuta As SqlCeDataAdapter
    Private dsInformeRuta As DataSet
    Public dtInformeRuta As DataTable
    ''' <summary>
    ''' Rebuilds the whole list from the database. It can be called again on a form that is already
    ''' loaded to refresh the report.
    ''' </summary>
    Public Sub cargar_informe()

        Dim f As New funciones
        Dim oPanelItem1 As MyPanelItem1
        Dim nombreCompleto As String = String.Empty
        Dim encabezado As String
        Dim nombre As String
        Dim numero_espacios As Integer = 0
        Dim longitud_nombre As Integer = 0
        Dim longitud_codigo As Integer = 0
        Dim longitud_litros As Integer = 0
        Dim longitud_total As Integer = 0
        Dim totalRecogidas As Double = 0
        Dim totalTrasvases As Double = 0

        ' Puts the keyboard back on its normal plane if another plane is active when the report is
        ' built.
        If CN50KeyboardPlane.GetCurrentPlane <> CN50KeyboardPlane.KeyBoardPlanes.Normal Then
            CN50KeyboardPlane.KeyBoardPlane = CN50KeyboardPlane.KeyBoardPlanes.Normal
        End If
        Me.senseListCtrl.Clear()
        encabezado = String.Empty
        longitud_nombre = Variables.nombre_conductor.Length
        longitud_codigo = (Variables.matricula_camion.Length + 2)
        ' Width taken by the driver name plus the plate and its two brackets. For example, a
        ' 10-character name and a 7-character plate give 10 + 9 = 19, so the padding argument is
        ' len_cabecera - 20.
        numero_espacios = longitud_nombre + longitud_codigo
        encabezado = Variables.nombre_conductor + f.poner_espacios(0, len_cabecera - numero_espacios - 1) + "[" + Variables.matricula_camion + "]"
        senseListCtrl.AddItem(New SensePanelDividerItem("Divider01", encabezado))
        cn = New SqlCeConnection(Variables.connectionString)
        dsInformeRuta = New DataSet
        Try
            cn.Open()

            ' Collections (tipo -1, joined to their farmer and route) and transfers are merged
            ' into one column layout. Columns a transfer lacks are filled with '' or 0, and
            ' trasvase.depositos appears under the simogan column. Sorting by fecha, hora, then
            ' tipo puts a collection ahead of a transfer with a higher tipo at the same time.
            sql = "select recogidas.fecha as fecha, recogidas.hora as hora, ganaderos.codigo as codigo_ganadero, ganaderos.nombre as nombre_ganadero, ganaderos.cif as cif_ganadero, " & _
          "recogidas.litros as litros, rutas.codigo_impr as codigo_impr, recogidas.simogan as simogan, " & _
          "recogidas.cisterna as cisterna, recogidas.temperatura as temperatura, recogidas.muestra as muestra, " & _
          "recogidas.id_incidencia as id_incidencia, recogidas.incidencia as incidencia, " & _
          "recogidas.codigo_muestra as codigo_muestra, -1 as tipo " & _
          "from recogidas inner join ganaderos on recogidas.codigo_ganadero = ganaderos.codigo inner join rutas on " & _
          "rutas.codigo=ganaderos.codigo_ruta " & _
          "where recogidas.imei=@imei and " & _
          "recogidas.estado <> '0' and " & _
          "recogidas.codigo_ruta <> '0' and " & _
          "ganaderos.codigo_ruta <> '0' " & _
          "union " & _
          "select trasvase.fecha as fecha, trasvase.hora as hora, '' as codigo_ganadero, '' as nombre_ganadero, '' as cif_ganadero, trasvase.litros as litros, " & _
          "'' as codigo_impr, trasvase.depositos as simogan, trasvase.cisterna as cisterna, '' as temperatura, '' as muestra, 0 as id_incidencia, " & _
          "'' as incidencia, '' as codigo_muestra, trasvase.tipo as tipo from trasvase " & _
          "where trasvase.imei=@imei2 order by fecha asc, hora asc, tipo asc"

            daInformeRuta = New SqlCeDataAdapter(sql, cn)
            ' Both parameters carry the same IMEI, one per half of the UNION. A Nothing IMEI is
            ' sent as an empty string.
            daInformeRuta.SelectCommand.Parameters.AddWithValue("@imei", If(Variables.imei, String.Empty))
            daInformeRuta.SelectCommand.Parameters.AddWithValue("@imei2", If(Variables.imei, String.Empty))
            daInformeRuta.Fill(dsInformeRuta, "trabajo_diario")
            daInformeRuta = Nothing
            If Not (cn Is Nothing) Then
                If (cn.State <> ConnectionState.Closed) Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        Catch ex As Exception
            If Not (cn Is Nothing) Then
                If (cn.State <> ConnectionState.Closed) Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        Finally
        End Try

        ' A failed query leaves no table; an empty one then shows the "Sin datos" item.
        dtInformeRuta = If(dsInformeRuta.Tables("trabajo_diario"), New DataTable)

        senseListCtrl.BeginUpdate()

        oPanelItem1 = New MyPanelItem1
        If dtInformeRuta.Rows.Count > 0 Then
            senseListCtrl.AddItem(New SensePanelDividerItem("Divider03", "-------------------INFORME RUTA-------------------"))
            Dim siguiente As String = String.Empty
            For i = 0 To dtInformeRuta.Rows.Count - 1
                siguiente = String.Empty

                ' A tipo of -1 marks a collection row; every other tipo is a transfer.
                Select Case dtInformeRuta.Rows(i)("tipo").ToString()
                    Case "-1"
                        ' Collections whose litres read exactly "0" get no line and add nothing to
                        ' the total.
                        If dtInformeRuta.Rows(i)("litros").ToString().Replace(".", ",") <> "0" Then
                            oPanelItem1 = New MyPanelItem1
                            oPanelItem1.ShowSeparator = True

                            nombreCompleto = ""

                            nombreCompleto = dtInformeRuta.Rows(i)("nombre_ganadero").ToString()
                            longitud_nombre = 0
                            longitud_codigo = 0
                            longitud_litros = 0
                            longitud_total = 0
                            longitud_nombre = nombreCompleto.Length
                            longitud_codigo = (dtInformeRuta.Rows(i)("codigo_ganadero").ToString().Length) + 3 'se le suma 3 por los corchetes"[]"
                            ' Name column width is len_cabecera minus the code and litres parts.
                            ' For example, code "123" takes 6 and litres "450" takes 11, so the
                            ' name gets len_cabecera - 17 characters. Longer names are cut to that
                            ' width and shorter ones are padded.
                            longitud_litros = (dtInformeRuta.Rows(i)("litros").ToString().Replace(".", ",").Length) + 8 'Se le suma 8 por el espacio entre el final del nombre y el inicio de los litros,
                            'el espacio, la cadena "lts" y el punto final.
                            longitud_total = len_cabecera - (longitud_codigo + longitud_litros)
                            If nombreCompleto.Length >= longitud_total Then
                                nombreCompleto = Strings.Left(nombreCompleto, longitud_total)
                            Else
                                nombreCompleto = nombreCompleto + f.poner_espacios(0, longitud_total - nombreCompleto.Length - 1)
                            End If
                            oPanelItem1.PrimaryText = String.Format("{0}", "[" + Me.dtInformeRuta.Rows(i)("codigo_ganadero").ToString() + "] " + nombreCompleto + " (" + Me.dtInformeRuta.Rows(i)("litros").ToString().Replace(".", ",") + " lts.)")

                            Me.senseListCtrl.AddItem(oPanelItem1)
                            Try
                                ' Commas are turned into dots before conversion. A value that
                                ' fails to convert adds 0, so the row still shows but is left out
                                ' of the total.
                                totalRecogidas = totalRecogidas + System.Convert.ToDouble(Me.dtInformeRuta.Rows(i)("litros").ToString().Replace(",", "."))
                            Catch ex As Exception
                                totalRecogidas = totalRecogidas + 0
                            End Try

                        End If
                    Case Else
                        ' Transfers with empty or "0" litres are skipped. Tipo 1 is labelled
                        ' ENLACE, tipo 2 DESCARGA, and any other value TRASVASE.
                        If dtInformeRuta.Rows(i)("litros").ToString().Replace(".", ",") <> "" And dtInformeRuta.Rows(i)("litros").ToString().Replace(".", ",") <> "0" Then
                            siguiente = "TRASVASE"
                            If (Me.dtInformeRuta.Rows(i)("tipo").ToString() = "1") Then
                                siguiente = "ENLACE"
                            End If
                            If (Me.dtInformeRuta.Rows(i)("tipo").ToString() = "2") Then
                                siguiente = "DESCARGA"
                            End If
                            oPanelItem1 = New MyPanelItem1
                            oPanelItem1.ShowSeparator = True

                            ' Transfer lines use SecondaryText and show the time and tank, while
                            ' collection lines use PrimaryText with the farmer code and name.
                            oPanelItem1.SecondaryText = String.Format("{0}", "[" + Me.dtInformeRuta.Rows(i)("hora").ToString() + "] " + siguiente + " [" + Me.dtInformeRuta.Rows(i)("cisterna").ToString() + "] (" + Me.dtInformeRuta.Rows(i)("litros").ToString().Replace(".", ",") + " lts.)")


                            Me.senseListCtrl.AddItem(oPanelItem1)
                            Try
                                totalTrasvases = totalTrasvases + System.Convert.ToDouble(Me.dtInformeRuta.Rows(i)("litros").ToString().Replace(",", "."))
                            Catch ex As Exception
                                totalTrasvases = totalTrasvases + 0
                            End Try
                        End If
                End Select

            Next i

            'Totales
            Me.senseListCtrl.AddItem(New SensePanelDividerItem("Divider04", "--------------------TOTALES---------------------"))
            oPanelItem1 = New MyPanelItem1
            oPanelItem1.PrimaryText = String.Format("{0}", "---Total Recogidas: " + totalRecogidas.ToString().Replace(".", ",") + " lts")
            Me.senseListCtrl.AddItem(oPanelItem1)

            oPanelItem1 = New MyPanelItem1
            oPanelItem1.PrimaryText = String.Format("{0}", "---Total Trasvases: " + totalTrasvases.ToString().Replace(".", ",") + " lts")
            Me.senseListCtrl.AddItem(oPanelItem1)

            oPanelItem1 = New MyPanelItem1
            ' Net litres are collections minus transfers. For example, 1200 collected and 800
            ' transferred show TOTAL 400, and more transferred than collected gives a negative
            ' total.
            Dim total As Double = totalRecogidas - totalTrasvases
            oPanelItem1.PrimaryText = String.Format("{0}", "---TOTAL: " + total.ToString().Replace(".", ",") + " lts")
            Me.senseListCtrl.AddItem(oPanelItem1)

        Else
            ' Shown both when the query returns no rows and when it failed, since the table then
            ' comes back empty.
            oPanelItem1 = New MyPanelItem1
            oPanelItem1.PrimaryText = String.Format("{0}", "Sin datos desde última descarga.")
            Me.senseListCtrl.AddItem(oPanelItem1)

        End If
        f = Nothing
        Me.senseListCtrl.EndUpdate()
    End Sub

    Private Sub mnVolver_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnVolver.Click
        ' Hides rather than closes, so GetInstance later returns this same form with its list
        ' intact.
        Me.Hide()
    End Sub

    Private Sub mnImprimir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnImprimir.Click
        ' Only an OK answer to the confirmation goes on to read the header data and print.
        If BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Está a punto de imprimir el informe.¿Está usted seguro?", "Imprimir Ruta Día", 1) = Windows.Forms.DialogResult.OK Then

            Dim producto As String = String.Empty
            Dim nombre_comprador As String = String.Empty
            Dim direccion_comprador As String = String.Empty
            Dim cp_comprador As String = String.Empty
            Dim poblacion_comprador As String = String.Empty
            Dim provincia_comprador As String = String.Empty
            Dim cif_comprador As String = String.Empty
            Dim numero_comprador As String = String.Empty
            Dim nombre_conductor As String = String.Empty
            Dim dni_conductor As String = String.Empty
            Dim matricula_camion As String = String.Empty
            Dim matricula_remolque As String = String.Empty

            cn = New SqlCeConnection(Variables.connectionString)
            ' Header data for the printout comes from the inicios_sesion row of the current
            ' driver.
            sql = "select producto_trasportado, nombre_comprador, direccion_comprador, cp_comprador, localidad_comprador, provincia_comprador, cif_comprador, registro_comprador, nombre_conductor, dni_conductor, matricula_camion, remolque_camion from inicios_sesion where id_conductor=@id_conductor"
            Dim rdr As SqlCeDataReader = Nothing
            Try
                cn.Open()
                cm = New SqlCeCommand(sql, cn)
                ' A Nothing driver id is sent as an empty string.
                cm.Parameters.AddWithValue("@id_conductor", If(Variables.id_conductor, String.Empty))
                rdr = cm.ExecuteReader()
                cm = Nothing
                ' Only the first matching inicios_sesion row is read. With no row, every field
                ' stays empty and printing still goes ahead; a NULL column prints empty.
                If rdr.Read() Then
                    producto = rdr.Item("producto_trasportado").ToString()
                    nombre_comprador = rdr.Item("nombre_comprador").ToString()
                    direccion_comprador = rdr.Item("direccion_comprador").ToString()
                    cp_comprador = rdr.Item("cp_comprador").ToString()
                    poblacion_comprador = rdr.Item("localidad_comprador").ToString()
                    provincia_comprador = rdr.Item("provincia_comprador").ToString()
                    cif_comprador = rdr.Item("cif_comprador").ToString()
                    numero_comprador = rdr.Item("registro_comprador").ToString()
                    nombre_conductor = rdr.Item("nombre_conductor").ToString()
                    dni_conductor = rdr.Item("dni_conductor").ToString()
                    matricula_camion = rdr.Item("matricula_camion").ToString()
                    matricula_remolque = rdr.Item("remolque_camion").ToString()
                End If
                If Not (rdr Is Nothing) Then
                    If Not (rdr.IsClosed) Then
                        rdr.Close()
                    End If
                    rdr = Nothing
                End If

                If Not (cn Is Nothing) Then
                    If (cn.State <> ConnectionState.Closed) Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            Catch ex As Exception
                ' Any failure while reading resets every field to empty, so a half-read row is
                ' never printed. Printing still goes ahead afterwards.
                producto = String.Empty
                nombre_comprador = String.Empty
                direccion_comprador = String.Empty
                cp_comprador = String.Empty
                poblacion_comprador = String.Empty
                provincia_comprador = String.Empty
                cif_comprador = String.Empty
                numero_comprador = String.Empty
                nombre_conductor = String.Empty
                dni_conductor = String.Empty
                matricula_camion = String.Empty
                matricula_remolque = String.Empty
                If Not (rdr Is Nothing) Then
                    If Not (rdr.IsClosed) Then
                        rdr.Close()
                    End If
                    rdr = Nothing
                End If

                If Not (cn Is Nothing) Then
                    If (cn.State <> ConnectionState.Closed) Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            Finally
            End Try
            Dim fi As New funcionesImprimir
            ' imprimir_informe receives only the header fields; a False result shows the error
            ' message and leaves the form open for another try.
            If fi.imprimir_informe(producto, nombre_comprador, direccion_comprador, cp_comprador, poblacion_comprador, provincia_comprador, cif_comprador, _
                                   numero_comprador, nombre_conductor, dni_conductor, matricula_camion, matricula_remolque) = False Then
                BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Ha ocurrido un error al intentar imprimir el informe. Antes de volver a imprimir el informe asegurese de tener la impresora encendida y conectada.", "Error de impresión", 0)

            End If
            fi = Nothing

        End If
    End Sub
End Class
