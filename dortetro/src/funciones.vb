Imports System.Xml
Imports System.IO
Imports System.Net
Imports System.Data.SqlServerCe

''' <summary>
''' Every method that touches the local database opens its own connection into the shared cn field
''' and drops it when done, so calls on one instance must not overlap: a nested call replaces cn
''' under the caller.
''' </summary>
Public Class funciones
    ''' <summary>
    ''' Holds the text of the statement being built; it is reused by each method and carries no
    ''' meaning between calls.
    ''' </summary>
    Dim sql As String
    ''' <summary>
    ''' Shared by all database methods. guardar_bandeja_salida reassigns it, so callers close their
    ''' own connection before calling it, as cargar_datos and guardar_fin_ruta do.
    ''' </summary>
    Public cn As SqlCeConnection
    Public cm As SqlCeCommand

    ''' <summary>
    ''' Asks the server for the data of the given route group and, only when the reply's respuesta
    ''' node reads "OK", hands the document to cargar_datos, whose result becomes this method's
    ''' result.
    ''' </summary>
    Public Function actualizacion_datos(ByVal rutas As String) As Boolean
        Try
            Dim peticion As String = "?accion=actualizacion" _
            & "&imei=" & Variables.imei _
            & "&id_conductor=" & Variables.id_conductor _
            & "&grupo_rutas=" & rutas

            Dim xmlRespuesta As XmlDocument
            xmlRespuesta = New XmlDocument
            ' enviarDatos does not throw for network or parse failures but returns a KO document,
            ' so the check below also covers a failed request.
            xmlRespuesta = enviarDatos(peticion)

            Dim respuesta As String
            ' A reply without a datos/respuesta node makes SelectSingleNode return Nothing, and
            ' reading InnerText then throws; the Catch below turns that into False.
            respuesta = xmlRespuesta.SelectSingleNode("//datos/respuesta").InnerText

            If respuesta = "OK" Then
                Return cargar_datos(xmlRespuesta)
            Else
                Return False
            End If

        Catch EX As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Sends one GET request to Variables.serviceUrl plus the given query string and returns the
    ''' parsed XML answer. On any failure it returns a built document whose respuesta is KO and
    ''' whose mensaje holds the error text, so callers can test a single node either way.
    ''' </summary>
    Public Function enviarDatos(ByVal peticion As String) As System.Xml.XmlDocument

        Dim xmlRespuesta As New XmlDocument
        Dim webResponse As HttpWebResponse = Nothing

        Try
            ' Each request gets the device time as fecha_envio and the app version as v, after
            ' whatever query the caller passed.
            Dim Url As String = Variables.serviceUrl & peticion & "&fecha_envio=" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & "&v=" & Variables.version_app

            Dim solicitudWeb As WebRequest = WebRequest.Create(Url)
            ' Variables.timeout_peticion is in seconds and Timeout takes milliseconds; for example
            ' a setting of 30 gives 30000.
            solicitudWeb.Timeout = Variables.timeout_peticion * 1000
            Dim flujo As Stream

            Dim peticion_inicio As String = "?accion=inicio_peticion_actualizacion" _
            & "&imei=" & Variables.imei _
            & "&id_conductor=" & Variables.id_conductor _
            & "&fecha_dispositivo=" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
            ' A start marker is queued in the local outbox before the request, so the server later
            ' learns an update was attempted even if this request never returns.
            guardar_bandeja_salida(peticion_inicio)


            ' Setting Proxy to Nothing sends the request directly instead of through any system
            ' proxy.
            solicitudWeb.Proxy = Nothing

            ' The end marker below is queued only when GetResponse returns; a timeout or HTTP
            ' error jumps to the Catch and leaves only the start marker in the outbox.
            webResponse = solicitudWeb.GetResponse()

            Dim peticion_fin As String = "?accion=fin_peticion_actualizacion" _
            & "&imei=" & Variables.imei _
            & "&id_conductor=" & Variables.id_conductor _
            & "&fecha_dispositivo=" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
            guardar_bandeja_salida(peticion_fin)

            flujo = webResponse.GetResponseStream

            Dim strResp As String
            Dim sR As New StreamReader(flujo)
            strResp = sR.ReadToEnd()

            ' LoadXml throws on a body that is not well-formed XML, which sends control to the
            ' Catch and yields the KO document.
            xmlRespuesta.LoadXml(strResp)

            sR.Close()

            flujo.Close()

            webResponse.Close()

        Catch EX As Exception
            ' An answer that can't be read leaves the response open; closing it frees its connection.
            If Not webResponse Is Nothing Then webResponse.Close()
            Dim respuesta As String = "<?xml version=""1.0"" encoding=""utf-8""?><datos><respuesta>KO</respuesta><mensaje>" & EX.Message & "</mensaje></datos>"
            ' The built document has the same datos/respuesta shape that actualizacion_datos
            ' reads, so its KO makes that method return False.
            xmlRespuesta.LoadXml(respuesta)
        End Try

        Return xmlRespuesta

    End Function


    ''' <summary>
    ''' Applies a server reply to the local database and to Variables. When the sqls text contains
    ''' the separator, it first empties the data tables, then runs each statement from the reply. It
    ''' then copies driver and truck fields into Variables and queues a fin_actualizacion message;
    ''' it returns True only when that message was queued and no downloaded statement failed.
    ''' </summary>
    Public Function cargar_datos(ByVal xmlRespuesta As System.Xml.XmlDocument) As Boolean

        Dim cargar As Boolean
        cargar = False
        ' Set when one of the downloaded statements fails, so a partial reload is not reported as done.
        Dim sql_fallida As Boolean = False

        cn = New SqlCeConnection(Variables.connectionString)

        Try
            cn.Open()
            cm = New SqlCeCommand
            cm.Connection = cn

            Dim sqls As String = String.Empty
            Dim buscar As Integer
            ' The whole batch of statements arrives as the text of the first datos/sqls/sql node,
            ' separated by "||".
            sqls = xmlRespuesta.SelectSingleNode("//datos/sqls/sql").InnerText

            If (sqls <> "") Then


                buscar = sqls.IndexOf("||")

                ' The tables are wiped only when "||" appears after position 0. For "A||B" IndexOf
                ' returns 1 and the reload runs; a single statement with no separator gives -1 and
                ' nothing is deleted or run, and a batch that starts with "||" gives 0 and is also
                ' skipped.
                If (buscar > 0) Then
                    ' Outbox rows with enviado other than 0 are removed; rows still waiting to be
                    ' sent (enviado=0, set by guardar_bandeja_salida) survive the reload.
                    sql = "Delete From bandeja_salida where enviado<>0"

                    ' Each delete has its own empty Catch, so a failing delete does not stop the
                    ' rest of the wipe or the load.
                    Try
                        cm.CommandText = sql
                        cm.ExecuteNonQuery()

                    Catch ex As Exception
                    End Try

                    sql = "Delete From ganaderos"

                    Try
                        cm.CommandText = sql
                        cm.ExecuteNonQuery()

                    Catch ex As Exception
                    End Try

                    sql = "Delete From incidencias"

                    Try
                        cm.CommandText = sql
                        cm.ExecuteNonQuery()

                    Catch ex As Exception
                    End Try

                    sql = "Delete From inicios_sesion"

                    Try
                        cm.CommandText = sql
                        cm.ExecuteNonQuery()

                    Catch ex As Exception
                    End Try

                    sql = "Delete From recogidas"

                    Try
                        cm.CommandText = sql
                        cm.ExecuteNonQuery()

                    Catch ex As Exception
                    End Try

                    sql = "Delete From rutas"

                    Try
                        cm.CommandText = sql
                        cm.ExecuteNonQuery()

                    Catch ex As Exception
                    End Try

                    sql = "Delete From rutas_x_conductor"

                    Try
                        cm.CommandText = sql
                        cm.ExecuteNonQuery()

                    Catch ex As Exception
                    End Try

                    sql = "Delete From trasvase"

                    Try
                        cm.CommandText = sql
                        cm.ExecuteNonQuery()

                    Catch ex As Exception
                    End Try

                    Dim variable As String
                    Dim arrayString As String()

                    ' Split is given a separator string, and the check below skips empty pieces,
                    ' so blank entries produced around the separators are never executed.
                    arrayString = sqls.Split("||")

                    For Each variable In arrayString
                        If (variable <> "") Then
                            ' A failing statement is recorded but the loop goes on, so the
                            ' remaining statements still run and the reload is reported as failed
                            ' at the end.
                            Try
                                cm.CommandText = variable
                                cm.ExecuteNonQuery()

                            Catch ex As Exception
                                sql_fallida = True
                            End Try
                        End If
                    Next
                End If
            End If


            ' Each of these nodes must exist: a missing one makes InnerText throw, and the Catch
            ' returns False after the tables may already have been rewritten.
            Variables.id_conductor = xmlRespuesta.SelectSingleNode("//datos/conductor/id").InnerText
            Variables.codigo_conductor = xmlRespuesta.SelectSingleNode("//datos/conductor/codigo").InnerText
            Variables.nombre_conductor = xmlRespuesta.SelectSingleNode("//datos/conductor/nombre").InnerText
            Variables.dni_conductor = xmlRespuesta.SelectSingleNode("//datos/conductor/dni").InnerText

            Variables.matricula_camion = xmlRespuesta.SelectSingleNode("//datos/camion/matricula").InnerText
            Variables.remolque_camion = xmlRespuesta.SelectSingleNode("//datos/camion/remolque").InnerText
            Variables.codigo_terminal_camion = xmlRespuesta.SelectSingleNode("//datos/camion/codigo_terminal").InnerText

            Dim nombre_cooperativa As String = ""
            Dim direccion_cooperativa As String = ""
            Dim cp_cooperativa As String = ""
            Dim localidad_cooperativa As String = ""
            Dim provincia_cooperativa As String = ""
            Dim nif_cooperativa As String = ""
            Dim telefono_cooperativa As String = ""
            Dim registro_sanitario_cooperativa As String = ""

            ' The buyer fields are read only into locals, but reading them still requires every
            ' comprador node to be present, or the load fails.
            nombre_cooperativa = xmlRespuesta.SelectSingleNode("//datos/comprador/nombre").InnerText
            direccion_cooperativa = xmlRespuesta.SelectSingleNode("//datos/comprador/direccion").InnerText
            cp_cooperativa = xmlRespuesta.SelectSingleNode("//datos/comprador/cp").InnerText
            localidad_cooperativa = xmlRespuesta.SelectSingleNode("//datos/comprador/localidad").InnerText
            provincia_cooperativa = xmlRespuesta.SelectSingleNode("//datos/comprador/provincia").InnerText
            telefono_cooperativa = xmlRespuesta.SelectSingleNode("//datos/comprador/telefono").InnerText
            nif_cooperativa = xmlRespuesta.SelectSingleNode("//datos/comprador/cif").InnerText
            registro_sanitario_cooperativa = xmlRespuesta.SelectSingleNode("//datos/comprador/registro").InnerText

            Dim producto_transportado As String = ""
            producto_transportado = xmlRespuesta.SelectSingleNode("//datos/producto_transportado").InnerText

            ' The connection is closed before guardar_bandeja_salida runs, because that call puts
            ' a new connection into cn.
            If Not cm Is Nothing Then
                cm = Nothing
            End If
            If Not cn Is Nothing Then
                If (cn.State <> ConnectionState.Closed) Then
                    cn.Close()
                End If
                cn = Nothing
            End If

            Dim peticion_fin As String = "?accion=fin_actualizacion&res=1" _
            & "&imei=" & Variables.imei _
            & "&id_conductor=" & Variables.id_conductor _
            & "&fecha_dispositivo=" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
            ' The end message uses the driver id just read from the reply, not the one sent in the
            ' request.
            Dim vbs_fin As Boolean = guardar_bandeja_salida(peticion_fin)

            ' For example, if the end message was queued but one downloaded statement failed, this
            ' gives True And Not True, which is False.
            Return vbs_fin And Not sql_fallida

        Catch ex As Exception
            If Not cm Is Nothing Then
                cm = Nothing
            End If
            If Not cn Is Nothing Then
                If (cn.State <> ConnectionState.Closed) Then
                    cn.Close()
                End If
                cn = Nothing
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Stores a collection in the recogidas row given by id_recogida, marks the farmer's row in
    ''' ganaderos as done, and, when a route is active, queues a recogida message for the server.
    ''' The result is False if the local update fails; otherwise it is the outcome of queuing the
    ''' message, or True when no message is needed.
    ''' </summary>
    Public Function guardar_recogida(ByVal codigo_ganadero As String, ByVal simogan As String, ByVal fecha As String, ByVal hora As String, ByVal litros As String, ByVal muestra As String, ByVal n_recogidas As Integer, ByVal id_conduc As String, ByVal fecha_dispositivo As String, ByVal minutos As String, ByVal temperatura As String, ByVal id_incidencia As String, ByVal cisterna As String, ByVal imei_recogida As String, ByVal id_simogan As Integer, ByVal modificada As Boolean, ByVal id_recogida As Integer, ByVal incidencia As String, ByVal codigo_muestra As String) As Boolean

        Dim guardar As Boolean = False

        cn = New SqlCeConnection(Variables.connectionString)

        Try
            cn.Open()

            ' An edited collection keeps its original fecha and hora and only refreshes the
            ' modified date and time; a new one writes both pairs with the same values.
            If modificada Then
                sql = "Update recogidas set litros=@LR, muestra=@MR, estado=@ER, temperatura=@TR, id_incidencia=@IR, cisterna=@CIR, id_conductor=@ICR, imei=@IMEIR, fecha_modificada=@FMR, hora_modificada=@HMR, incidencia=@INR, codigo_muestra=@CMR where id=@IDR"
            Else
                sql = "Update recogidas set fecha=@FR, hora=@HR, litros=@LR, muestra=@MR, estado=@ER, temperatura=@TR, id_incidencia=@IR, cisterna=@CIR, id_conductor=@ICR, imei=@IMEIR, fecha_modificada=@FMR, hora_modificada=@HMR, incidencia=@INR, codigo_muestra=@CMR where id=@IDR"
            End If

            ' The parameters below are added one by one; if adding one throws, a fixed default
            ' takes its place so the update can still run.
            cm = New SqlCeCommand(sql, cn)

            Try
                cm.Parameters.Add("@INR", incidencia)
            Catch ex As Exception
                cm.Parameters.Add("@INR", "Sin Incidencia")
            End Try

            Try
                cm.Parameters.Add("@IDR", id_recogida)
            Catch ex As Exception
                cm.Parameters.Add("@IDR", 0)
            End Try

            Try
                cm.Parameters.Add("@IDSR", id_simogan)
            Catch ex As Exception
                cm.Parameters.Add("@IDSR", 1)
            End Try

            Try
                cm.Parameters.Add("@CGR", codigo_ganadero)
            Catch ex As Exception
                cm.Parameters.Add("@CGR", "0")
            End Try

            Try
                cm.Parameters.Add("@SR", simogan)
            Catch ex As Exception
                cm.Parameters.Add("@SR", "0")
            End Try

            Try
                cm.Parameters.Add("@CMR", codigo_muestra)
            Catch ex As Exception
                cm.Parameters.Add("@CMR", "-")
            End Try


            If modificada Then
                Try
                    cm.Parameters.Add("@FMR", fecha)
                Catch ex As Exception
                    cm.Parameters.Add("@FMR", "01/01/2001")
                End Try
                Try
                    ' The time is stored as hora and minutos joined by a colon, for example "9"
                    ' and "05" give "9:05"; no padding is applied.
                    cm.Parameters.Add("@HMR", hora & ":" & minutos)
                Catch ex As Exception
                    cm.Parameters.Add("@HMR", "00:00")
                End Try
            Else
                Try
                    cm.Parameters.Add("@FR", fecha)
                Catch ex As Exception
                    cm.Parameters.Add("@FR", "01/01/2001")
                End Try

                Try
                    cm.Parameters.Add("@HR", hora & ":" & minutos)
                Catch ex As Exception
                    cm.Parameters.Add("@HR", "00:00")
                End Try

                Try
                    cm.Parameters.Add("@FMR", fecha)
                Catch ex As Exception
                    cm.Parameters.Add("@FMR", "01/01/2001")
                End Try

                Try
                    cm.Parameters.Add("@HMR", hora & ":" & minutos)
                Catch ex As Exception
                    cm.Parameters.Add("@HMR", "00:00")
                End Try
            End If

            Try
                cm.Parameters.Add("@LR", litros)
            Catch ex As Exception
                cm.Parameters.Add("@LR", "0")
            End Try

            Try
                cm.Parameters.Add("@MR", muestra)
            Catch ex As Exception
                cm.Parameters.Add("@MR", "0")
            End Try

            Try
                ' The state is always written as "1" for a saved collection; resetear_recogidas
                ' sets it back to 0.
                cm.Parameters.Add("@ER", "1")
            Catch ex As Exception
                cm.Parameters.Add("@ER", "1")
            End Try

            Try
                cm.Parameters.Add("@ICR", id_conduc)
            Catch ex As Exception
                cm.Parameters.Add("@ICR", "0")
            End Try

            Try
                cm.Parameters.Add("@TR", temperatura)
            Catch ex As Exception
                cm.Parameters.Add("@TR", "")
            End Try

            Try
                cm.Parameters.Add("@IR", id_incidencia)
            Catch ex As Exception
                cm.Parameters.Add("@IR", "")
            End Try

            Try
                cm.Parameters.Add("@CIR", cisterna)
            Catch ex As Exception
                cm.Parameters.Add("@CIR", "")
            End Try

            Try
                cm.Parameters.Add("@IMEIR", imei_recogida)
            Catch ex As Exception
                cm.Parameters.Add("@IMEIR", "")
            End Try

            Try
                cm.ExecuteNonQuery()
                cm = Nothing

                ' The farmer is looked up by codigo_ganadero, so every ganaderos row with that
                ' code is set to estado 1.
                sql = "Update ganaderos set estado=1 where codigo=@CGE"
                cm = New SqlCeCommand(sql, cn)
                cm.Parameters.Add("@CGE", codigo_ganadero)
                cm.ExecuteNonQuery()
                cm = Nothing

                ' guardar turns True only after both updates succeed; any failure leaves it False,
                ' and no server message is queued.
                guardar = True

                If Not cn Is Nothing Then
                    If (cn.State <> ConnectionState.Closed) Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            Catch ex As Exception
                If Not cn Is Nothing Then
                    If (cn.State <> ConnectionState.Closed) Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            End Try

        Catch ex As Exception
            If Not cn Is Nothing Then
                If (cn.State <> ConnectionState.Closed) Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        End Try

        ' Nothing is queued when Variables.codigo_ruta is 0, so a collection saved with no active
        ' route stays local and the method still returns True.
        If guardar = True And Variables.codigo_ruta <> 0 Then
            Dim parametros As String = "?accion=recogida" _
                & "&imei=" & imei_recogida _
                & "&id_conductor=" & id_conduc _
                & "&codigo_ruta=" & Variables.codigo_ruta _
                & "&fecha_dispositivo=" & fecha_dispositivo _
                & "&codigo_ganaderia=" & codigo_ganadero _
                & "&fecha=" & fecha _
                & "&hora=" & hora _
                & "&minutos=" & minutos _
                & "&litros=" & litros _
                & "&muestra=" & muestra _
                & "&codigo_cisterna=" & simogan _
                & "&temperatura=" & temperatura _
                & "&id_incidencia=" & id_incidencia _
                & "&cisternas=" & cisterna _
                & "&id_simogan=" & id_simogan _
                & "&codigo_muestra=" & codigo_muestra _
            & "&matricula=" & Variables.matricula_camion _
            & "&remolque=" & Variables.remolque_camion
            ' The method's result now depends on the outbox insert as well, so a saved collection
            ' whose message could not be queued returns False.
            guardar = guardar_bandeja_salida(parametros)
        End If

        Return guardar

    End Function

    ''' <summary>
    ''' Marks the route given by ruta as started (estado 1, fecha_inicio) and then queues an
    ''' iniciar_finalizar_ruta message; it returns False if either step fails.
    ''' </summary>
    Public Function guardar_inicio_ruta(ByVal ruta As String, ByVal id_conduc As String, ByVal fecha As String) As Boolean

        Dim guardar As Boolean = False

        cn = New SqlCeConnection(Variables.connectionString)

        Try
            cn.Open()

            sql = "Update rutas set fecha_inicio=@FR, estado=@ER where codigo=@CRR"

            cm = New SqlCeCommand(sql, cn)

            Try
                cm.Parameters.Add("@FR", fecha)
            Catch ex As Exception
                cm.Parameters.Add("@FR", "0")
            End Try

            Try
                cm.Parameters.Add("@ER", "1")
            Catch ex As Exception
                cm.Parameters.Add("@ER", "1")
            End Try

            Try
                cm.Parameters.Add("@CRR", ruta)
            Catch ex As Exception
                cm.Parameters.Add("@CRR", "0")
            End Try

            Try
                cm.ExecuteNonQuery()
                cm = Nothing

                guardar = True

                If Not cn Is Nothing Then
                    If (cn.State <> ConnectionState.Closed) Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            Catch ex As Exception
                If Not cn Is Nothing Then
                    If (cn.State <> ConnectionState.Closed) Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            End Try

        Catch ex As Exception
            If Not cn Is Nothing Then
                If (cn.State <> ConnectionState.Closed) Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        End Try

        If guardar Then
            ' The message takes the route code from Variables.codigo_ruta, not from the ruta
            ' argument, and the driver id from id_conduc.
            Dim parametros As String = "?accion=iniciar_finalizar_ruta" _
            & "&imei=" & Variables.imei _
            & "&id_conductor=" & id_conduc _
            & "&codigo_ruta=" & Variables.codigo_ruta _
            & "&fecha_dispositivo=" & fecha _
            & "&matricula=" & Variables.matricula_camion _
            & "&remolque=" & Variables.remolque_camion
            guardar = guardar_bandeja_salida(parametros)
        End If

        Return guardar

    End Function

    ''' <summary>
    ''' Marks the route as finished (estado 2, fecha_fin), clears all collection data through
    ''' resetear_recogidas, and queues the same iniciar_finalizar_ruta action as the start; the
    ''' message is queued only if the reset succeeded.
    ''' </summary>
    Public Function guardar_fin_ruta(ByVal ruta As String, ByVal id_conduc As String, ByVal fecha As String) As Boolean

        Dim guardar As Boolean = False

        cn = New SqlCeConnection(Variables.connectionString)

        Try
            cn.Open()

            sql = "Update rutas set fecha_fin=@FR, estado=@ER where codigo=@CRR"

            cm = New SqlCeCommand(sql, cn)

            Try
                cm.Parameters.Add("@FR", fecha)
            Catch ex As Exception
                cm.Parameters.Add("@FR", "0")
            End Try

            Try
                cm.Parameters.Add("@ER", "2")
            Catch ex As Exception
                cm.Parameters.Add("@ER", "2")
            End Try

            Try
                cm.Parameters.Add("@CRR", ruta)
            Catch ex As Exception
                cm.Parameters.Add("@CRR", "0")
            End Try

            Try
                cm.ExecuteNonQuery()
                cm = Nothing

                ' The connection is closed before resetear_recogidas, which opens its own
                ' connection in cn.
                If (cn.State <> ConnectionState.Closed) Then
                    cn.Close()
                End If

                If Not cn Is Nothing Then
                    cn = Nothing
                End If

                ' guardar stays False if the route update throws, so neither the reset nor the
                ' message happens then.
                guardar = resetear_recogidas()

            Catch ex As Exception
                If Not cn Is Nothing Then
                    If (cn.State <> ConnectionState.Closed) Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            End Try

        Catch ex As Exception
            If (cn.State <> ConnectionState.Closed) Then
                cn.Close()
            End If
            If Not cn Is Nothing Then
                cn = Nothing
            End If
        End Try

        If guardar Then
            Dim parametros As String = "?accion=iniciar_finalizar_ruta" _
            & "&imei=" & Variables.imei _
            & "&id_conductor=" & id_conduc _
            & "&codigo_ruta=" & Variables.codigo_ruta _
            & "&fecha_dispositivo=" & fecha _
            & "&matricula=" & Variables.matricula_camion _
            & "&remolque=" & Variables.remolque_camion
            guardar = guardar_bandeja_salida(parametros)
        End If

        Return guardar

    End Function

    ''' <summary>
    ''' Inserts a transfer row built from the arguments and the current driver, truck and route in
    ''' Variables, then queues a trasvase message with the same data.
    ''' </summary>
    Public Function guardar_trasvase(ByVal depositos As String, ByVal cisterna As String, ByVal litros As String, ByVal tipo As Integer) As Boolean
        Dim guardar As Boolean = False

        ' The date is taken as dd/MM/yyyy, while hora holds date and time and is sent only as
        ' fecha_dispositivo; the stored time is built from h and m, for example 14 and 07 give
        ' "14:07".
        Dim fecha As String = DateTime.Now.ToString("dd/MM/yyyy")
        Dim hora As String = DateTime.Now.ToString("dd/MM/yyyy HH:mm")

        Dim h As String = DateTime.Now.ToString("HH")
        Dim m As String = DateTime.Now.ToString("mm")


        cn = New SqlCeConnection(Variables.connectionString)

        Try
            cn.Open()

            sql = "insert into trasvase (depositos, cisterna, litros, fecha, hora, id_conductor, conductor, matricula, remolque, codigo_ruta, tipo, imei) values (@DT, @CT, @LT, @FT, @HT, @IDCT, @NCT, @MT, @RT, @CRT, @TPT, @IMEIT)"

            cm = New SqlCeCommand(sql, cn)

            Try
                cm.Parameters.Add("@DT", depositos)
            Catch ex As Exception
                cm.Parameters.Add("@DT", "0")
            End Try

            Try
                cm.Parameters.Add("@CT", cisterna)
            Catch ex As Exception
                cm.Parameters.Add("@CT", "0")
            End Try

            Try
                cm.Parameters.Add("@LT", litros)
            Catch ex As Exception
                cm.Parameters.Add("@LT", "0")
            End Try

            Try
                cm.Parameters.Add("@FT", fecha)
            Catch ex As Exception
                cm.Parameters.Add("@FT", "01/01/2001")
            End Try

            Try
                cm.Parameters.Add("@HT", h & ":" & m)
            Catch ex As Exception
                cm.Parameters.Add("@HT", "00:00")
            End Try

            Try
                cm.Parameters.Add("@IDCT", Variables.id_conductor)
            Catch ex As Exception
                cm.Parameters.Add("@IDCT", "0")
            End Try

            Try
                cm.Parameters.Add("@NCT", Variables.nombre_conductor)
            Catch ex As Exception
                cm.Parameters.Add("@NCT", "")
            End Try

            Try
                cm.Parameters.Add("@MT", Variables.matricula_camion)
            Catch ex As Exception
                cm.Parameters.Add("@MT", "0")
            End Try

            Try
                cm.Parameters.Add("@RT", Variables.remolque_camion)
            Catch ex As Exception
                cm.Parameters.Add("@RT", "")
            End Try

            Try
                cm.Parameters.Add("@CRT", Variables.codigo_ruta)
            Catch ex As Exception
                cm.Parameters.Add("@CRT", "")
            End Try

            Try
                ' tipo is passed as an Integer here and sent unchanged in the message.
                cm.Parameters.Add("@TPT", tipo)
            Catch ex As Exception
                cm.Parameters.Add("@TPT", "0")
            End Try

            Try
                cm.Parameters.Add("@IMEIT", Variables.imei)
            Catch ex As Exception
                cm.Parameters.Add("@IMEIT", "")
            End Try

            Try
                cm.ExecuteNonQuery()
                cm = Nothing
                guardar = True
                If Not cn Is Nothing Then
                    If (cn.State <> ConnectionState.Closed) Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            Catch ex As Exception
                If Not cn Is Nothing Then
                    If (cn.State <> ConnectionState.Closed) Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            End Try

        Catch ex As Exception
            If Not cn Is Nothing Then
                If (cn.State <> ConnectionState.Closed) Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        End Try

        If guardar Then
            Dim parametros As String = "?accion=trasvase" _
            & "&imei=" & Variables.imei _
            & "&fecha_dispositivo=" & hora _
            & "&codigo_ruta=" & Variables.codigo_ruta _
            & "&id_conductor=" & Variables.id_conductor _
            & "&nombre_conductor=" & Variables.nombre_conductor _
            & "&matricula=" & Variables.matricula_camion _
            & "&remolque=" & Variables.remolque_camion _
            & "&depositos=" & depositos _
            & "&cisterna=" & cisterna _
            & "&litros=" & litros _
            & "&fecha=" & fecha _
            & "&hora=" & h _
            & "&minutos=" & m _
            & "&tipo=" & tipo
            ' As in the other save methods, a stored transfer whose message cannot be queued makes
            ' the method return False.
            guardar = guardar_bandeja_salida(parametros)
        End If

        Return guardar


    End Function

    ''' <summary>
    ''' Queues one server message in the local outbox table. It appends the terminal code, inserts
    ''' the row with enviado=2, reads back its id, appends that id as id_bandeja_salida and rewrites
    ''' the row with enviado=0, which marks it as pending. Returns True only when all steps succeed.
    ''' </summary>
    Public Function guardar_bandeja_salida(ByVal parametros_envio As String) As Boolean

        Dim guardar As Boolean = False

        Dim id_bandeja_salida As Integer = 0
        Dim reader As SqlCeDataReader

        cn = New SqlCeConnection(Variables.connectionString)

        ' The terminal code is added before the id, so the stored text ends with
        ' "&codigo_terminal=...&id_bandeja_salida=n".
        parametros_envio = parametros_envio & "&codigo_terminal=" & Variables.codigo_terminal_camion

        Try
            cn.Open()

            sql = "insert into bandeja_salida (variables,enviado) values (@VBS,@EBS)"

            cm = New SqlCeCommand(sql, cn)

            Try
                cm.Parameters.Add("@VBS", parametros_envio)
            Catch ex As Exception
                cm.Parameters.Add("@VBS", "?accion=error")
            End Try

            Try
                ' The value 2 flags the row just inserted, so the query below can find it apart
                ' from pending rows, which have 0.
                cm.Parameters.Add("@EBS", 2)
            Catch ex As Exception
                cm.Parameters.Add("@EBS", "2")
            End Try

            Try
                cm.ExecuteNonQuery()

                cm = Nothing

                ' The new id is taken as the highest id among rows still flagged 2; for example,
                ' if the insert got id 57, the text gets "&id_bandeja_salida=57" and row 57
                ' becomes pending.
                sql = "select max(id) as id_bandeja_salida from bandeja_salida where enviado=2"

                cm = New SqlCeCommand(sql, cn)

                reader = cm.ExecuteReader()

                cm = Nothing

                reader.Read()

                ' If the read returned no usable value, Convert.ToInt32 throws and the Catch
                ' returns False, leaving the row with enviado=2.
                id_bandeja_salida = Convert.ToInt32(reader("id_bandeja_salida"))

                parametros_envio = parametros_envio & "&id_bandeja_salida=" & id_bandeja_salida

                sql = "update bandeja_salida set variables=@VBS, enviado=0 where id=@IDBS"

                cm = New SqlCeCommand(sql, cn)
                cm.Parameters.Add("@VBS", parametros_envio)
                cm.Parameters.Add("@IDBS", id_bandeja_salida)

                cm.ExecuteNonQuery()

                cm = Nothing

                If Not reader Is Nothing Then
                    If Not reader.IsClosed Then
                        reader.Close()
                    End If
                    reader = Nothing
                End If

                If Not cn Is Nothing Then
                    If (cn.State <> ConnectionState.Closed) Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If

                guardar = True

            Catch ex As Exception
                id_bandeja_salida = 0
                If Not reader Is Nothing Then
                    If Not reader.IsClosed Then
                        reader.Close()
                    End If
                    reader = Nothing
                End If
                If Not cn Is Nothing Then
                    If (cn.State <> ConnectionState.Closed) Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            End Try

        Catch ex As Exception
            If Not reader Is Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                End If
                reader = Nothing
            End If
            If Not cn Is Nothing Then
                If (cn.State <> ConnectionState.Closed) Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        End Try

        Return guardar

    End Function

    ''' <summary>
    ''' Turns letters into digits using a fixed table, each letter in either case: y1 u2 i3 h4 j5 k6
    ''' b7 n8 m9, with x and "." both becoming ",". For example "YuI.x" gives "123,,". Other
    ''' characters pass through unchanged.
    ''' </summary>
    Public Function poner_numeros(ByVal cadena As String) As String
        Dim respuesta As String = cadena

        respuesta = Replace(respuesta, "y", "1")
        respuesta = Replace(respuesta, "Y", "1")
        respuesta = Replace(respuesta, "u", "2")
        respuesta = Replace(respuesta, "U", "2")
        respuesta = Replace(respuesta, "i", "3")
        respuesta = Replace(respuesta, "I", "3")
        respuesta = Replace(respuesta, "h", "4")
        respuesta = Replace(respuesta, "H", "4")
        respuesta = Replace(respuesta, "j", "5")
        respuesta = Replace(respuesta, "J", "5")
        respuesta = Replace(respuesta, "k", "6")
        respuesta = Replace(respuesta, "K", "6")
        respuesta = Replace(respuesta, "b", "7")
        respuesta = Replace(respuesta, "B", "7")
        respuesta = Replace(respuesta, "n", "8")
        respuesta = Replace(respuesta, "N", "8")
        respuesta = Replace(respuesta, "m", "9")
        respuesta = Replace(respuesta, "M", "9")
        respuesta = Replace(respuesta, "x", ",")
        respuesta = Replace(respuesta, "X", ",")
        respuesta = Replace(respuesta, ".", ",")

        Return respuesta
    End Function

    ''' <summary>
    ''' Returns one space for each value from inicio to fin inclusive, so inicio 3 and fin 5 give
    ''' three spaces; when fin is below inicio the loop body never runs and the result is empty.
    ''' </summary>
    Public Function poner_espacios(ByVal inicio As Object, ByVal fin As Object) As String
        Dim respuesta As String = String.Empty
        For x As Object = inicio To fin Step 1
            respuesta = respuesta & " "
        Next
        Return respuesta
    End Function

    ''' <summary>
    ''' Puts the route and farmer states back to 0, clears the collected fields of the collections,
    ''' and deletes this device's transfers. Returns True only when all four statements succeed.
    ''' </summary>
    Public Function resetear_recogidas() As Boolean
        Dim resetear As Boolean = False

        cn = New SqlCeConnection(Variables.connectionString)

        Try
            cn.Open()

            ' Rows with code '0' are left untouched, both here for rutas and below for recogidas
            ' with codigo_ruta '0'.
            sql = "update rutas set estado=0 where codigo <> '0'"
            cm = New SqlCeCommand(sql, cn)
            ' The statements are not run in a transaction, so if a later statement fails, the
            ' earlier ones stay applied and the method returns False.
            cm.ExecuteNonQuery()
            cm = Nothing

            sql = "update ganaderos set estado=0"
            cm = New SqlCeCommand(sql, cn)
            cm.ExecuteNonQuery()
            cm = Nothing

            sql = "update recogidas set estado = 0, temperatura = '', litros = '', fecha = '', hora = '', muestra = '', cisterna = '', id_incidencia = 0, incidencia = '', fecha_modificada = '', hora_modificada = '', codigo_muestra='' where codigo_ruta <> '0'"
            cm = New SqlCeCommand(sql, cn)
            cm.ExecuteNonQuery()
            cm = Nothing

            ' Only transfers recorded with this device's imei are removed; rows from other imei
            ' values stay.
            sql = "Delete from trasvase where imei=@IMEIT"
            cm = New SqlCeCommand(sql, cn)
            cm.Parameters.Add("@IMEIT", Variables.imei)
            cm.ExecuteNonQuery()
            cm = Nothing

            If Not cn Is Nothing Then
                If (cn.State <> ConnectionState.Closed) Then
                    cn.Close()
                End If
                cn = Nothing
            End If

            resetear = True

        Catch ex As Exception
            resetear = False
            If Not cn Is Nothing Then
                If (cn.State <> ConnectionState.Closed) Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        End Try

        Return resetear

    End Function
End Class
