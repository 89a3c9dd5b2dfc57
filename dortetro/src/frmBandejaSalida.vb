' Shows the local outbox table bandeja_salida as a scrolling list split into unsent rows
' (enviado=0) and sent rows (enviado=1), and rebuilds that list on load, on each timer tick and
' after every change. Tapping an entry asks for confirmation, then replaces that row with a copy
' tagged as deleted, queued as pending or as sent according to its section, and reloads. Menu
' actions wipe the local data tables and reload them through funciones, reset the semaforo table
' and re-enable the route form's send timer, or go back to the route form. One shared instance is
' handed out by GetInstance. The two DataTables filled by the loader are shared with the click
' handlers, which turn an item's list position back into a row number, so list order and table
' order must match.
Imports System.ComponentModel
Imports imeiWindowsMobileDLL
Imports System.Data.SqlServerCe
Imports BribeRia.SenseSDK
Imports BribeRia.SenseSDK.DrawingCE
Imports Intermec.Print.LinePrinter

Public Class frmBandejaSalida

    Private sql As String
    ''' <summary>
    ''' Shared by every method; each one opens its own connection into this field, closes it and
    ''' sets it to Nothing before returning or on error.
    ''' </summary>
    Public cn As SqlCeConnection
    Public cm As SqlCeCommand
    Private daBandeja As SqlCeDataAdapter
    Private dsBandeja As DataSet
    ''' <summary>
    ''' Kept after each load so the click handlers can look up the tapped entry's id and variables
    ''' by row number; replaced wholesale on every reload.
    ''' </summary>
    Public dt_bandeja_salida_pendientes As DataTable
    Public dt_bandeja_salida_hechos As DataTable

    ''' <summary>
    ''' The single form instance handed out by GetInstance; a disposed instance counts as absent,
    ''' and KillInstance clears it.
    ''' </summary>
    Private Shared _ObjSingleton As frmBandejaSalida = Nothing
    ''' <summary>
    ''' Created only while a new instance is being built, and set back to Nothing straight
    ''' afterwards.
    ''' </summary>
    Private Shared _Mutex As Threading.Mutex = Nothing
    Private Sub frmBandejaSalida_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' A closed form reloads nothing more, so its timer stops with it.
        If Not (tmrTickerEnvioBandeja Is Nothing) Then tmrTickerEnvioBandeja.Enabled = False
        senseListCtrl = Nothing
    End Sub

    Private Sub frmBandejaSalida_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        senseListCtrl.Clear()
    End Sub

    ''' <summary>
    ''' The global flag tells other code that this form has been loaded at least once.
    ''' </summary>
    Private Sub frmBandejaSalida_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        formBandejaSalidaCargado = True
        cargar_bandeja_de_salida()


    End Sub

    ''' <summary>
    ''' Rebuilds the whole list from the database: restarts the reload timer, reads pending rows
    ''' oldest first and sent rows newest first, then adds a divider, one item per pending row (or a
    ''' placeholder), a second divider, and one item per sent row (or a placeholder). The item order
    ''' set here is what both click handlers use to map a tapped item back to a table row.
    ''' </summary>
    Public Sub cargar_bandeja_de_salida()


        'recuperamos los datos guardados en la apliacion para mostrarloslos al comercial

        ' The timer of the previous load is released before its replacement starts.
        If Not (tmrTickerEnvioBandeja Is Nothing) Then tmrTickerEnvioBandeja.Dispose()
        ' tmrTickerEnvioBandeja is declared WithEvents, so assigning the new Timer to it
        ' re-attaches the Tick handler, and each tick calls this method again, which replaces the
        ' timer once more.
        tmrTickerEnvioBandeja = New Timer

        ' intervaloEnvio is in seconds and the timer wants milliseconds; for example 30 gives
        ' 30000.
        tmrTickerEnvioBandeja.Interval = intervaloEnvio * 1000
        tmrTickerEnvioBandeja.Enabled = True


        ' Clearing first means a reload never adds items on top of the previous list.
        senseListCtrl.Clear()

        ' A failed open jumps straight to the catch, and the second query then fails too, so both
        ' tables end up empty.
        cn = New SqlCeConnection(connectionString)

        dsBandeja = New DataSet

        Try
            cn.Open()

            sql = "select id, variables, enviado from bandeja_salida where enviado=0 order by id asc"
            daBandeja = New SqlCeDataAdapter(sql, cn)
            daBandeja.Fill(dsBandeja, "envios_pendientes")
            daBandeja = Nothing
        Catch ex As Exception

        End Try

        ' A failed query leaves no table, and the list is then built from an empty one.
        dt_bandeja_salida_pendientes = If(dsBandeja.Tables("envios_pendientes"), New DataTable)


        Try
            ' Runs on the connection opened for the first query, so it must come before the
            ' connection is closed below.
            sql = "select id, variables, enviado from bandeja_salida where enviado=1 order by id desc"
            daBandeja = New SqlCeDataAdapter(sql, cn)
            daBandeja.Fill(dsBandeja, "envios_hechos")
            daBandeja = Nothing
        Catch ex As Exception

        End Try

        If Not (cn Is Nothing) Then
            If cn.State <> ConnectionState.Closed Then
                cn.Close()
            End If
            cn = Nothing
        End If

        dt_bandeja_salida_hechos = If(dsBandeja.Tables("envios_hechos"), New DataTable)

        dsBandeja = Nothing

        ' BeginUpdate and EndUpdate bracket all additions so the control redraws once, not after
        ' each item.
        senseListCtrl.BeginUpdate()

        ' When both tables are empty a single message item is shown and no dividers are added.
        If (dt_bandeja_salida_pendientes.Rows.Count > 0) Or (dt_bandeja_salida_hechos.Rows.Count > 0) Then

            ' The divider is the first item, which is why the first pending entry sits one
            ' position further down.
            senseListCtrl.AddItem(New SensePanelDividerItem("Divider03", "--------------------SIN ENVIAR---------------------"))
            Dim i As Integer 'contador

            Dim datos() As String
            Dim datos_campo() As String

            Dim variables_default As String = String.Empty
            Dim variables As String = String.Empty

            ' With nothing pending but something sent, one placeholder item still fills the
            ' section; OnClickGeneric_Hechos counts it as one entry.
            If (dt_bandeja_salida_pendientes.Rows.Count > 0) Then
                For i = 0 To dt_bandeja_salida_pendientes.Rows.Count - 1
                    variables_default = String.Empty
                    variables = String.Empty
                    ' The query already filters on enviado=0; a row failing this test would add no
                    ' item and shift the positions that OnClickGeneric_Pendientes turns back into
                    ' row numbers.
                    If dt_bandeja_salida_pendientes.Rows(i).Item("enviado").ToString = "0" Then
                        Dim newItem As New MyPanelItem1

                        variables_default = dt_bandeja_salida_pendientes.Rows(i).Item("variables").ToString

                        If variables_default <> "" Then
                            ' The stored variables are a query-string style list of key=value
                            ' pairs joined by "&"; only the keys ?accion, fecha_dispositivo and
                            ' tipo add text to the summary line.
                            datos = variables_default.Split("&"c)

                            If IsArray(datos) Then

                                Dim var As String = String.Empty

                                For Each campo As String In datos
                                    var = String.Empty
                                    If campo <> "" Then
                                        datos_campo = campo.Split("="c)

                                        If IsArray(datos_campo) Then


                                            ' The separating space is added before the key is
                                            ' checked, so a field with any other key still adds a
                                            ' space. For example "?accion=alta&lat=5&tipo=2"
                                            ' becomes "alta" plus a space, another space for lat,
                                            ' then "DESCARGA", giving "alta  DESCARGA".
                                            If variables <> "" Then
                                                variables = variables & " "
                                            End If

                                            If datos_campo(0) = "?accion" Then

                                                variables = variables & datos_campo(1)
                                            ElseIf datos_campo(0) = "fecha_dispositivo" Then
                                                variables = variables & datos_campo(1)

                                            ElseIf datos_campo(0) = "tipo" Then
                                                ' tipo 1 is shown as ENLACE and tipo 2 as DESCARGA;
                                                ' any other value adds nothing.
                                                var = ""
                                                If datos_campo(1) = "1" Then
                                                    var = "ENLACE"
                                                End If
                                                If datos_campo(1) = "2" Then
                                                    var = "DESCARGA"
                                                End If
                                                variables = variables & var
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If

                        newItem.ShowSeparator = True
                        ' Pending entries show the row id in brackets and the summary in upper
                        ' case, for example "[7] ALTA  DESCARGA"; sent entries below keep the
                        ' original case.
                        newItem.SecondaryText = String.Format("{0}", "[" + dt_bandeja_salida_pendientes.Rows(i).Item("id").ToString + "] " + variables.ToUpper)
                        AddHandler newItem.OnClick, AddressOf OnClickGeneric_Pendientes
                        senseListCtrl.AddItem(newItem)


                    End If

                Next
            Else

                ' This placeholder has no click handler, so tapping it does nothing.
                Dim newItem As New MyPanelItem1

                newItem.PrimaryText = String.Format("{0}", "Sin envios pendientes.")

                senseListCtrl.AddItem(newItem)
            End If

            ' With P pending items, or the single placeholder when there are none, this divider
            ' sits at position P+1 and the first sent entry at P+2.
            senseListCtrl.AddItem(New SensePanelDividerItem("Divider04", "--------------------ENVIADOS---------------------"))

            If (dt_bandeja_salida_hechos.Rows.Count > 0) Then

                For i = 0 To dt_bandeja_salida_hechos.Rows.Count - 1
                    variables_default = String.Empty
                    variables = String.Empty

                    ' As in the pending loop, a skipped row would misalign the positions used by
                    ' OnClickGeneric_Hechos.
                    If dt_bandeja_salida_hechos.Rows(i).Item("enviado").ToString = "1" Then
                        Dim newItem As New MyPanelItem1

                        variables_default = dt_bandeja_salida_hechos.Rows(i).Item("variables").ToString

                        If variables_default <> "" Then
                            datos = variables_default.Split("&"c)

                            If IsArray(datos) Then

                                Dim var As String = String.Empty

                                For Each campo As String In datos
                                    var = String.Empty
                                    If campo <> "" Then
                                        datos_campo = campo.Split("="c)

                                        If IsArray(datos_campo) Then


                                            If variables <> "" Then
                                                variables = variables & " "
                                            End If

                                            If datos_campo(0) = "?accion" Then

                                                variables = variables & datos_campo(1)
                                            ElseIf datos_campo(0) = "fecha_dispositivo" Then
                                                variables = variables & datos_campo(1)

                                            ElseIf datos_campo(0) = "tipo" Then
                                                var = ""
                                                If datos_campo(1) = "1" Then
                                                    var = "ENLACE"
                                                End If
                                                If datos_campo(1) = "2" Then
                                                    var = "DESCARGA"
                                                End If
                                                variables = variables & var

                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If

                        newItem.ShowSeparator = True
                        newItem.SecondaryText = String.Format("{0}", "[" + dt_bandeja_salida_hechos.Rows(i).Item("id").ToString + "] " + variables)
                        AddHandler newItem.OnClick, AddressOf OnClickGeneric_Hechos
                        senseListCtrl.AddItem(newItem)

                    End If


                Next
            Else

                Dim newItem As New MyPanelItem1

                newItem.PrimaryText = String.Format("{0}", "Sin envios realizados.")
                senseListCtrl.AddItem(newItem)

            End If


        Else 'Si NO hay datos guardados en la bandeja de salida


            ' Reached only when both tables are empty.
            Dim newItem As New MyPanelItem1

            newItem.PrimaryText = String.Format("{0}", "No hay envios guardados.")
            senseListCtrl.AddItem(newItem)

        End If

        senseListCtrl.EndUpdate()


    End Sub

    ''' <summary>
    ''' Deletes a pending entry: after a Yes answer it writes a copy of its variables tagged
    ''' borrado=1 and pendiente=1 as a new pending row carrying its own id, removes the original
    ''' row, and reloads the list.
    ''' </summary>
    Private Sub OnClickGeneric_Pendientes(ByVal Sender As Object)

        Dim resp As DialogResult

        ' Position 0 is the "SIN ENVIAR" divider, so the item at position 1 is row 0; for example
        ' the item at position 4 is row 3.
        Dim dr As Integer = CType(Sender, MyPanelItem1).Index - 1

        Dim id As Integer = 0

        Try
            ' If the id cannot be read it falls back to 0, and the delete below then targets id 0.
            id = Convert.ToInt32(dt_bandeja_salida_pendientes.Rows(dr).Item("id"))
        Catch ex As Exception
            id = 0

        End Try

        Dim variables_envio As String = CType(dt_bandeja_salida_pendientes.Rows(dr).Item("variables"), String)



        '--------opcion 1---------
        resp = SenseAPIs.SenseMessageBox.Show("Está a punto de borrar el registro seleccionado. ¿Está usted seguro?", "Base de datos", SenseMessageBoxButtons.YesNo)

        If resp = Windows.Forms.DialogResult.OK Then

            Dim dr_eliminar_variables_sql As SqlCeDataReader


            cn = New SqlCeConnection(connectionString)

            Dim id_bandeja_salida_insertado As Integer = 0

            ' For example "?accion=alta" becomes "?accion=alta&borrado=1&pendiente=1".
            variables_envio = variables_envio & "&borrado=1&pendiente=1"
            Try
                cn.Open()

                ' The row is inserted with enviado=2 so that the next query can find it apart from
                ' ordinary pending and sent rows.
                sql = "insert into bandeja_salida (variables,enviado) values (@VBS,@EBS)"
                cm = New SqlCeCommand(sql, cn)
                Try
                    cm.Parameters.Add("@VBS", variables_envio)

                Catch ex As Exception
                    cm.Parameters.Add("@VBS", "?accion=error")
                End Try
                Try
                    ' If adding the number fails, the same value is tried again as text.
                    cm.Parameters.Add("@EBS", 2)

                Catch ex As Exception
                    cm.Parameters.Add("@EBS", "2")
                End Try

                cm.ExecuteNonQuery()
                cm = Nothing

                ' The highest id among rows with enviado=2 is taken as the one just inserted; the
                ' update below moves that row out of state 2.
                sql = "select max(id) as id_bandeja_salida from bandeja_salida where enviado=2"
                cm = New SqlCeCommand(sql, cn)
                dr_eliminar_variables_sql = cm.ExecuteReader()
                cm = Nothing


                ' With no row read, the id stays 0 and the following update targets id 0.
                If dr_eliminar_variables_sql.Read Then

                    id_bandeja_salida_insertado = Convert.ToInt32(dr_eliminar_variables_sql("id_bandeja_salida"))

                End If


                ' The new row records its own id; for example with new id 12 the text gains
                ' "&id_bandeja_salida=12", and the row is set to enviado=0 so the next load lists
                ' it as pending.
                variables_envio = variables_envio & "&id_bandeja_salida=" & id_bandeja_salida_insertado
                sql = "update bandeja_salida set variables=@VBS, enviado=0 where id=@IDB"
                cm = New SqlCeCommand(sql, cn)
                cm.Parameters.Add("@VBS", variables_envio)
                cm.Parameters.Add("@IDB", id_bandeja_salida_insertado)
                cm.ExecuteNonQuery()
                cm = Nothing

                ' The original row is removed only after its tagged copy has been written, so a
                ' failure before this point leaves the original in place.
                sql = "Delete From bandeja_salida where id=" & id
                cm = New SqlCeCommand(sql, cn)
                cm.ExecuteNonQuery()
                cm = Nothing

                'mandando a la bandeja de salida el regiustro borrado

                If Not (dr_eliminar_variables_sql Is Nothing) Then
                    If Not (dr_eliminar_variables_sql.IsClosed) Then
                        dr_eliminar_variables_sql.Close()
                    End If
                    dr_eliminar_variables_sql = Nothing
                End If

                If Not (cn Is Nothing) Then
                    If cn.State <> ConnectionState.Closed Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If


            Catch ex As Exception

                If Not (dr_eliminar_variables_sql Is Nothing) Then
                    If Not (dr_eliminar_variables_sql.IsClosed) Then
                        dr_eliminar_variables_sql.Close()
                    End If
                    dr_eliminar_variables_sql = Nothing
                End If

                If Not (cn Is Nothing) Then
                    If cn.State <> ConnectionState.Closed Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            End Try

            ' Runs whether or not the database steps succeeded, so the list always reflects the
            ' table's current contents.
            cargar_bandeja_de_salida()

        End If
    End Sub

    ''' <summary>
    ''' Deletes a sent entry the same way OnClickGeneric_Pendientes does, but tags the copy
    ''' pendiente=0 and stores it with enviado=1, so it is listed among the sent entries.
    ''' </summary>
    Private Sub OnClickGeneric_Hechos(ByVal Sender As Object)

        Dim resp As DialogResult

        ' When nothing is pending the section still holds one placeholder item, so the count used
        ' for the offset is at least 1.
        Dim num_pend As Integer = dt_bandeja_salida_pendientes.Rows.Count

        If num_pend <= 0 Then
            num_pend = 1
        End If

        ' Subtracts the pending items plus both dividers. For example, with 3 pending entries the
        ' first sent entry is at position 5, and 5 - 3 - 2 gives row 0; with none pending it is at
        ' position 3, and 3 - 1 - 2 also gives row 0.
        Dim dr As Integer = CType(Sender, MyPanelItem1).Index - num_pend - 2

        Dim id As Integer = 0

        Try
            id = Convert.ToInt32(dt_bandeja_salida_hechos.Rows(dr).Item("id"))
        Catch ex As Exception
            id = 0

        End Try

        Dim variables_envio As String = CType(dt_bandeja_salida_hechos.Rows(dr).Item("variables"), String)



        '--------opcion 1---------
        resp = SenseAPIs.SenseMessageBox.Show("Está a punto de borrar el registro seleccionado. ¿Está usted seguro?", "Base de datos", SenseMessageBoxButtons.YesNo)

        If resp = Windows.Forms.DialogResult.OK Then

            Dim dr_eliminar_variables_sql As SqlCeDataReader


            cn = New SqlCeConnection(connectionString)

            Dim id_bandeja_salida_insertado As Integer = 0

            ' The copy differs from the pending case only in this pendiente value and in the
            ' enviado value set by the update below.
            variables_envio = variables_envio & "&borrado=1&pendiente=0"
            Try
                cn.Open()

                sql = "insert into bandeja_salida (variables,enviado) values (@VBS,@EBS)"
                cm = New SqlCeCommand(sql, cn)
                Try
                    cm.Parameters.Add("@VBS", variables_envio)

                Catch ex As Exception
                    cm.Parameters.Add("@VBS", "?accion=error")
                End Try
                Try
                    cm.Parameters.Add("@EBS", 2)

                Catch ex As Exception
                    cm.Parameters.Add("@EBS", "2")
                End Try

                cm.ExecuteNonQuery()
                cm = Nothing

                sql = "select max(id) as id_bandeja_salida from bandeja_salida where enviado=2"
                cm = New SqlCeCommand(sql, cn)
                dr_eliminar_variables_sql = cm.ExecuteReader()
                cm = Nothing


                If dr_eliminar_variables_sql.Read Then

                    id_bandeja_salida_insertado = Convert.ToInt32(dr_eliminar_variables_sql("id_bandeja_salida"))

                End If

                variables_envio = variables_envio & "&id_bandeja_salida=" & id_bandeja_salida_insertado
                ' enviado=1 places the tagged copy in the sent section, ordered newest first, so
                ' it appears at the top after the reload.
                sql = "update bandeja_salida set variables=@VBS, enviado=1 where id=@IDB"
                cm = New SqlCeCommand(sql, cn)
                cm.Parameters.Add("@VBS", variables_envio)
                cm.Parameters.Add("@IDB", id_bandeja_salida_insertado)
                cm.ExecuteNonQuery()
                cm = Nothing

                'mandando a la bandeja de salida el regiustro borrado
                sql = "Delete From bandeja_salida where id=" & id
                cm = New SqlCeCommand(sql, cn)
                cm.ExecuteNonQuery()
                cm = Nothing

                If Not (dr_eliminar_variables_sql Is Nothing) Then
                    If Not (dr_eliminar_variables_sql.IsClosed) Then
                        dr_eliminar_variables_sql.Close()
                    End If
                    dr_eliminar_variables_sql = Nothing
                End If

                If Not (cn Is Nothing) Then
                    If cn.State <> ConnectionState.Closed Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If


            Catch ex As Exception

                If Not (dr_eliminar_variables_sql Is Nothing) Then
                    If Not (dr_eliminar_variables_sql.IsClosed) Then
                        dr_eliminar_variables_sql.Close()
                    End If
                    dr_eliminar_variables_sql = Nothing
                End If

                If Not (cn Is Nothing) Then
                    If cn.State <> ConnectionState.Closed Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            End Try

            cargar_bandeja_de_salida()

        End If

    End Sub

    ''' <summary>
    ''' Every tick rebuilds the list from the table, picking up rows whose enviado value has been
    ''' changed elsewhere.
    ''' </summary>
    Private Sub tmrTickerEnvioBandeja_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrTickerEnvioBandeja.Tick

        cargar_bandeja_de_salida()


    End Sub


    ''' <summary>
    ''' After a Yes answer it resets the semaforo table, empties the seven local data tables, and
    ''' asks funciones to reload the data; on success it shows the route form, refreshing its routes
    ''' first if it was loaded before.
    ''' </summary>
    Private Sub mnBorrarDatos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnBorrarDatos.Click

        Dim result As DialogResult
        result = SenseAPIs.SenseMessageBox.Show("Está a punto de borrar todos los datos y de cargar todos los datos de la aplicación. ¿Está usted seguro?", "Borrar y Cargar Datos", SenseMessageBoxButtons.YesNo)

        If result = Windows.Forms.DialogResult.OK Then

            Cursor.Current = Cursors.WaitCursor

            cn = New SqlCeConnection(connectionString)
            Try
                cn.Open()

                ' Sets activo to 0 and clears fecha on every semaforo row; the same reset is done
                ' by mnReinicioEnvios_Click.
                sql = "update semaforo set activo=0, fecha=''"
                cm = New SqlCeCommand(sql, cn)
                cm.ExecuteNonQuery()
                cm = Nothing

            Catch ex As Exception

            End Try

            ' Each delete has its own Try, so a failure on one table does not stop the others from
            ' being emptied; if the open above failed, every delete fails and is passed over.
            sql = "Delete From ganaderos"
            Try
                cm = New SqlCeCommand(sql, cn)
                cm.ExecuteNonQuery()
                cm = Nothing
            Catch ex As Exception

            End Try

            sql = "Delete From incidencias"
            Try
                cm = New SqlCeCommand(sql, cn)
                cm.ExecuteNonQuery()
                cm = Nothing
            Catch ex As Exception

            End Try

            sql = "Delete From inicios_sesion"
            Try
                cm = New SqlCeCommand(sql, cn)
                cm.ExecuteNonQuery()
                cm = Nothing
            Catch ex As Exception

            End Try

            sql = "Delete From recogidas"
            Try
                cm = New SqlCeCommand(sql, cn)
                cm.ExecuteNonQuery()
                cm = Nothing
            Catch ex As Exception

            End Try

            sql = "Delete From rutas"
            Try
                cm = New SqlCeCommand(sql, cn)
                cm.ExecuteNonQuery()
                cm = Nothing
            Catch ex As Exception

            End Try

            sql = "Delete From rutas_x_conductor"
            Try
                cm = New SqlCeCommand(sql, cn)
                cm.ExecuteNonQuery()
                cm = Nothing
            Catch ex As Exception

            End Try

            sql = "Delete From trasvase"
            Try
                cm = New SqlCeCommand(sql, cn)
                cm.ExecuteNonQuery()
                cm = Nothing
            Catch ex As Exception

            End Try

            If Not (cn Is Nothing) Then
                If cn.State <> ConnectionState.Closed Then
                    cn.Close()
                End If
                cn = Nothing
            End If

            ' grupo_rutas is passed empty, and the result decides which message is shown.
            Dim actualizacion_datos As Boolean = False

            ' The connection is closed before this call, so funciones works on the database
            ' without this form holding it open.
            Dim conect_funciones As New funciones

            Dim grupo_rutas As String = String.Empty

            actualizacion_datos = conect_funciones.actualizacion_datos(grupo_rutas)
            conect_funciones = Nothing


            Cursor.Current = Cursors.Default
            If actualizacion_datos Then

                SenseAPIs.SenseMessageBox.Show("Los datos de la aplicación se han actualizado correctamente.", "Actualizar Datos", SenseMessageBoxButtons.OK)

                ' GetInstance returns the existing route form or creates one; cargaRutas runs only
                ' when formRutasCargado is set, meaning that form has loaded before.
                _ObjFormRutas = frmRutas.GetInstance
                If formRutasCargado = True Then

                    _ObjFormRutas.cargaRutas()

                End If

                _ObjFormRutas.Show()


            Else
                SenseAPIs.SenseMessageBox.Show("En estos momentos no se puede actualizar los datos de la aplicación.", "Actualizar Datos", SenseMessageBoxButtons.OK)

            End If

        End If

    End Sub

    Private WithEvents _ObjFormRutas As frmRutas
    ''' <summary>
    ''' Stops the reload timer, shows the route form, and hides this form instead of closing it, so
    ''' the same instance stays available to GetInstance.
    ''' </summary>
    Private Sub mnCerrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnCerrar.Click

        tmrTickerEnvioBandeja.Enabled = False


        ' Because the field is WithEvents, setting it to Nothing also detaches the Tick handler.
        tmrTickerEnvioBandeja = Nothing

        _ObjFormRutas = frmRutas.GetInstance

        If formRutasCargado = True Then
            _ObjFormRutas.cargaRutas()
        End If


        _ObjFormRutas.Show()
        Me.Hide()

    End Sub

    ''' <summary>
    ''' Holds the reload timer that cargar_bandeja_de_salida replaces on each load; it is Nothing
    ''' before the first load and after mnCerrar_Click.
    ''' </summary>
    Public WithEvents tmrTickerEnvioBandeja As Timer = Nothing


    ''' <summary>
    ''' Turns the route form's send timer back on, then resets the semaforo table; a failure in the
    ''' first step does not prevent the second.
    ''' </summary>
    Private Sub mnReinicioEnvios_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnReinicioEnvios.Click

        Try

            _ObjFormRutas = frmRutas.GetInstance

            ' Asking GetInstance for the route form creates it if no instance exists yet.
            _ObjFormRutas.tmrTickerEnvio.Enabled = True

        Catch ex As Exception

        End Try


        cn = New SqlCeConnection(connectionString)

        Try
            cn.Open()

            sql = "update semaforo set activo=0, fecha=''"
            cm = New SqlCeCommand(sql, cn)
            cm.ExecuteNonQuery()
            cm = Nothing

            If Not (cn Is Nothing) Then
                If cn.State <> ConnectionState.Closed Then
                    cn.Close()
                End If
                cn = Nothing
            End If

        Catch ex As Exception

            If Not (cn Is Nothing) Then
                If cn.State <> ConnectionState.Closed Then
                    cn.Close()
                End If
                cn = Nothing
            End If


        End Try


    End Sub


    Public Event FormularioSingletonCerradoPorElUsuario As FormularioSingletonCerradoPorElUsuarioEventHandler
    Public Delegate Sub FormularioSingletonCerradoPorElUsuarioEventHandler(ByVal sender As Object, ByVal ev As System.EventArgs)

    ''' <summary>
    ''' True both before the first instance is made and after that instance has been disposed, so
    ''' GetInstance rebuilds a disposed form.
    ''' </summary>
    Public Shared ReadOnly Property IsNothing() As Boolean
        Get
            Dim _returnValue As Boolean = False

            If _ObjSingleton Is Nothing OrElse _ObjSingleton.IsDisposed Then _returnValue = True

            Return _returnValue
        End Get
    End Property

    ''' <summary>
    ''' Returns the single instance, creating it when IsNothing is true, and brings it to the front
    ''' on every call.
    ''' </summary>
    Public Shared ReadOnly Property GetInstance() As frmBandejaSalida
        Get
            Try

                If frmBandejaSalida.IsNothing Then

                    If _Mutex Is Nothing Then _Mutex = New System.Threading.Mutex     ' Esta instruccion, se realiza una unica vez durante la vida del objeto.

                    ' The check is repeated inside the locked section so that only one caller
                    ' creates the form when several arrive together.
                    _Mutex.WaitOne()                         ' Inicio de la Seccion Critica, solo un thread a la vez

                    If frmBandejaSalida.IsNothing Then _ObjSingleton = New frmBandejaSalida

                    _Mutex.ReleaseMutex()                    ' Fin de la Seccion Critica

                    ' The mutex is dropped once creation is done, so a later creation makes a new
                    ' one.
                    If Not _Mutex Is Nothing Then _Mutex = Nothing  ' Liberando la memoria utilizada

                End If

            Catch ex As Exception

            End Try
            ' Runs on every call, including when the instance already existed.
            _ObjSingleton.BringToFront()

            Return _ObjSingleton

        End Get
    End Property

    ''' <summary>
    ''' Disposes the current instance and clears the reference, so the next GetInstance call builds
    ''' a new form; any exception is thrown again to the caller.
    ''' </summary>
    Public Shared Sub KillInstance()
        Try

            If Not (_Mutex Is Nothing) Then _Mutex = Nothing

            If Not _ObjSingleton Is Nothing Then
                If TypeOf (_ObjSingleton) Is IDisposable Then CType(_ObjSingleton, IDisposable).Dispose()
                _ObjSingleton = Nothing
            End If

        Catch ex As Exception
            Throw ex
        End Try


    End Sub



End Class
