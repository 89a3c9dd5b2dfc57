' Prints milk delivery receipts and a route report on a line printer. Each public function builds
' its own LinePrinter from printid, opens it, writes labelled lines by switching text styles on
' and off, then ends with FormFeed and Close and returns True. On any exception it tries to close
' the printer and returns False. The two receipt functions print only the values they are given.
' The report function also loads this device's pickups and transfers from a SQL CE database into
' dt_trabajo_diario_imprimir, prints them twice (detailed, then as one-line summaries) and ends
' with liter totals. Every call replaces the shared field lp, so a call must finish before the
' next one starts.
Imports tecladoNumericoIntermec
Imports imeiWindowsMobileDLL
Imports System.Data.SqlServerCe
Imports Intermec.Print

Public Class funcionesImprimir

    'variables generales
    Private sql As String
    ''' <summary>
    ''' imprimir_informe creates this connection and sets it to Nothing once it is closed, so on
    ''' both its normal and its failure paths it is left as Nothing.
    ''' </summary>
    Public cn As SqlCeConnection
    Public cm As SqlCeCommand
    ''' <summary>
    ''' Adapter for the route query; it is created per report and dropped right after Fill.
    ''' </summary>
    Private daDatosInforme As SqlCeDataAdapter
    ''' <summary>
    ''' A new DataSet is made for each report, and Fill adds the table "trabajo_diario" to it.
    ''' </summary>
    Private dsDatosInforme As DataSet

    ''' <summary>
    ''' Holds the rows of the last report printed and stays set after the call returns.
    ''' </summary>
    Public dt_trabajo_diario_imprimir As DataTable

    ''' <summary>
    ''' Printer of the call in progress; each function assigns a new instance here before opening
    ''' it.
    ''' </summary>
    Private lp As LinePrinter
    ''' <summary>
    ''' Identifier given to every LinePrinter constructor in this class.
    ''' </summary>
    Private printid As String = "PR2Bt_37COL"

    ''' <summary>
    ''' Prints one delivery receipt from the parameters alone, with no database access.
    ''' cad_litros_temperatura_muestra is printed as given under the LITROS/TEMPERATURA/MUESTRA
    ''' headings, so the caller must space its values to line up with them. Returns True once the
    ''' page is fed and the printer closed, and False if any printer call throws.
    ''' </summary>
    Public Function imprimir_comprobante_vacio(ByVal nombre_comprador As String, ByVal cif_comprador As String, ByVal registro_comprador As String, ByVal codigo_ruta_impr As String, ByVal fecha_ruta As String, ByVal hora_ruta As String, ByVal matricula_camion As String, ByVal remolque_camion As String, ByVal codigo_ganadero As String, ByVal nombre_ganadero As String, ByVal cif_ganadero As String, ByVal simogan_ganadero As String, ByVal cad_litros_temperatura_muestra As String, ByVal cadena_depts As String, ByVal codigo_muestra As String) As Boolean
        Try


            ' A fresh printer object per receipt; if the constructor or Open throws, the catch
            ' below handles it.
            lp = New LinePrinter(Me.printid)

            lp.Open()

            ' The holder title from Variables.cad_titular_informe is printed bold and double-wide,
            ' and both styles are switched off before Normal so the body starts in plain text.
            lp.BoldOn()
            lp.DoubleWideOn()
            lp.Write(Variables.cad_titular_informe)
            lp.DoubleWideOff()
            lp.BoldOff()

            ' Normal resets the style before each label. Values are printed in strike-out mode,
            ' and each StrikeOutOn is paired with StrikeOutOff so the next label comes out plain.
            lp.Normal()
            lp.NewLine()
            lp.UnderlineOn()
            lp.Write("            COMPROBANTE DE ENTREGA DE LECHE")
            lp.UnderlineOff()
            lp.NewLine()
            lp.NewLine()


            lp.Normal()
            lp.Write("COMPRADOR")
            lp.NewLine()

            lp.StrikeOutOn()
            lp.Write(" " + nombre_comprador)
            lp.StrikeOutOff()

            lp.NewLine()

            lp.Normal()
            lp.Write(" NIF/CIF: ")
            lp.StrikeOutOn()
            lp.Write(cif_comprador)
            lp.StrikeOutOff()

            lp.Normal()
            lp.Write(" REGISTRO: ")
            lp.StrikeOutOn()
            lp.Write(registro_comprador)
            lp.StrikeOutOff()
            lp.NewLine()

            lp.Normal()
            lp.Write(" ")
            lp.NewLine()


            ' Route number, date and time share one printed line; only NewLine starts a new one.
            lp.Normal()
            lp.Write("RUTA NUM.: ")
            lp.StrikeOutOn()
            lp.Write(codigo_ruta_impr)
            lp.StrikeOutOff()

            lp.Normal()
            lp.Write(" FECHA: ")
            lp.StrikeOutOn()
            lp.Write(fecha_ruta)
            lp.StrikeOutOff()

            lp.Normal()
            lp.Write(" HORA: ")
            lp.StrikeOutOn()
            lp.Write(hora_ruta)
            lp.StrikeOutOff()
            lp.NewLine()


            ' Truck plate, tank and deposits are written on one line, so long values run past the
            ' paper width and wrap.
            lp.Normal()
            lp.Write("MATRICULA: ")
            lp.StrikeOutOn()
            lp.Write(matricula_camion)
            lp.StrikeOutOff()

            lp.Normal()
            lp.Write(" CISTERNA: ")
            lp.StrikeOutOn()
            lp.Write(remolque_camion)
            lp.StrikeOutOff()

            lp.Normal()
            lp.Write(" DEPSTS.: ")
            lp.StrikeOutOn()
            lp.Write(cadena_depts)
            lp.StrikeOutOff()
            lp.NewLine()

            lp.Normal()
            lp.Write(" ")
            lp.NewLine()


            lp.Normal()
            lp.Write("EXPLOTACION")
            lp.NewLine()

            lp.StrikeOutOn()
            lp.Write(" " + codigo_ganadero + " " + nombre_ganadero)
            lp.StrikeOutOff()

            lp.NewLine()

            lp.Normal()
            lp.Write(" NIF/CIF: ")
            lp.StrikeOutOn()
            lp.Write(cif_ganadero)
            lp.StrikeOutOff()

            lp.Normal()
            lp.Write(" SIMOGAN: ")
            lp.StrikeOutOn()
            lp.Write(simogan_ganadero)
            lp.StrikeOutOff()
            lp.NewLine()

            lp.Normal()
            lp.Write(" CODIGO DE MUESTRA: ")
            lp.StrikeOutOn()
            lp.Write(codigo_muestra)
            lp.StrikeOutOff()
            lp.NewLine()


            lp.Normal()
            lp.Write(" ")
            lp.NewLine()

            ' The fixed spacing after "LITROS" and "TEMPERATURA" sets the columns the caller's
            ' value string has to match.
            lp.BoldOn()
            lp.Write("LITROS    ")
            lp.Write("TEMPERATURA    ")
            lp.Write("MUESTRA")
            lp.BoldOff()

            lp.NewLine()

            lp.BoldOn()
            lp.Write(cad_litros_temperatura_muestra)

            lp.BoldOff()
            lp.NewLine()


            ' Three blank lines and a form feed move the paper past the last printed line before
            ' the printer is closed.
            lp.NewLine()
            lp.NewLine()
            lp.NewLine()

            lp.FormFeed()

            ' Close releases the printer so the next print call can open a new LinePrinter on it.
            lp.Close()

            Return True
        Catch ex As Exception
            ' The printer opened for this receipt is released, so the next print can open it.
            Try
                ' If the constructor failed, lp may be Nothing or still the previous instance, and
                ' any error from Close is swallowed so the function still returns False.
                lp.Close()
            Catch ex2 As Exception
            End Try
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Prints the route report. The header comes from the parameters, then a section for each
    ''' pickup or transfer of this device, then a summary line per row, totals of liters and a
    ''' driver signature block. Returns True after FormFeed and Close; on any exception it closes
    ''' the connection, feeds and closes the printer, and returns False.
    ''' </summary>
    Public Function imprimir_informe(ByVal producto_trasportado_imprimir As String, ByVal nombre_comprador_imprimir As String, ByVal direccion_comprador_imprimir As String, ByVal cp_comprador_imprimir As String, ByVal localidad_comprador_imprimir As String, ByVal provincia_comprador_imprimir As String, ByVal cif_comprador_imprimir As String, ByVal registro_comprador_imprimir As String, ByVal nombre_conductor_imprimir As String, ByVal dni_conductor_imprimir As String, ByVal matricula_camion_imprimir As String, ByVal remolque_camion_imprimir As String) As Boolean

        ' The connection is only created here; it is opened inside the inner Try just before the
        ' query runs.
        cn = New SqlCeConnection(Variables.connectionString)

        ' Reused for each pickup row and set to "N" or "S" just before printing.
        Dim te_muestra As String = String.Empty
        ' Running sums, built only in the summary pass, that feed the TOTALES block.
        Dim total_recogidas As Double = 0
        Dim total_trasvases As Double = 0
        Dim total_litros_balance As Double = 0


        Try

            lp = New LinePrinter(Me.printid)

            lp.Open()

            lp.NewLine()
            lp.BoldOn()
            lp.DoubleWideOn()
            lp.Write(Variables.cad_titular_informe)
            lp.DoubleWideOff()
            lp.BoldOff()

            lp.Normal()
            lp.NewLine()
            lp.UnderlineOn()
            ' The report is stamped with the device's current time in day/month/year hour:minute
            ' form.
            lp.Write("           INFORME DE RUTA [" + DateTime.Now.ToString("dd/MM/yyyy HH:mm") + "]")
            lp.UnderlineOff()
            lp.NewLine()
            lp.NewLine()

            lp.Normal()
            lp.Write("PRODUCTO TRASPORTADO: ")
            lp.StrikeOutOn()
            lp.Write(producto_trasportado_imprimir)
            lp.StrikeOutOff()
            lp.NewLine()


            lp.Normal()
            lp.Write("COMPRADOR: ")
            lp.StrikeOutOn()
            lp.Write(nombre_comprador_imprimir)
            lp.StrikeOutOff()
            lp.NewLine()


            lp.Normal()
            lp.StrikeOutOn()
            ' The 11-space indent lines up the address lines under the value after "COMPRADOR: ",
            ' which is 11 characters long.
            lp.Write("           " + direccion_comprador_imprimir)
            lp.StrikeOutOff()
            lp.NewLine()

            lp.Normal()
            lp.StrikeOutOn()
            lp.Write("           " + cp_comprador_imprimir + " " + localidad_comprador_imprimir)
            lp.StrikeOutOff()
            lp.NewLine()

            lp.Normal()
            lp.StrikeOutOn()
            lp.Write("           " + provincia_comprador_imprimir)
            lp.StrikeOutOff()
            lp.NewLine()

            lp.Normal()
            lp.Write(" NIF/CIF:  ")
            lp.StrikeOutOn()
            lp.Write(cif_comprador_imprimir)
            lp.StrikeOutOff()
            lp.NewLine()


            lp.Normal()
            lp.Write(" REGISTRO: ")
            lp.StrikeOutOn()
            lp.Write(registro_comprador_imprimir)
            lp.StrikeOutOff()
            lp.NewLine()

            lp.Normal()
            lp.Write(" CONDUCTOR:")
            lp.StrikeOutOn()
            lp.Write(nombre_conductor_imprimir + " " + dni_conductor_imprimir)
            lp.StrikeOutOff()
            lp.NewLine()


            lp.Normal()
            lp.Write(" MATRICULA:")
            lp.StrikeOutOn()
            lp.Write(matricula_camion_imprimir)
            lp.StrikeOutOff()

            lp.Write(" REMOLQUE:")
            lp.StrikeOutOn()
            lp.Write(remolque_camion_imprimir)
            lp.StrikeOutOff()
            lp.NewLine()
            lp.NewLine()

            'cargamos los datos de la ruta
            dsDatosInforme = New DataSet

            ' The inner Try closes the connection on a query failure and carries on.
            ' dsDatosInforme then has no "trabajo_diario" table, so the Rows access below throws
            ' and the outer catch ends the report.
            Try
                cn.Open()

                ' Pickups join recogidas with ganaderos and rutas, keep only this imei and nonzero
                ' estado and route codes, and are tagged tipo -1. Transfers come from trasvase
                ' with their own tipo, use empty strings for the columns they lack, and put
                ' depositos into the simogan column. UNION merges identical rows, and sorting on
                ' fecha, hora and tipo puts a pickup (-1) before a transfer logged at the same
                ' time.
                Me.sql = "select " + _
                "recogidas.fecha as fecha, recogidas.hora as hora, " + _
                "ganaderos.codigo as codigo_ganadero, ganaderos.nombre as nombre_ganadero, ganaderos.cif as cif_ganadero, " + _
                "recogidas.litros as litros, rutas.codigo_impr as codigo_impr, " + _
                "recogidas.simogan as simogan, recogidas.cisterna as cisterna, " + _
                "recogidas.temperatura as temperatura, recogidas.muestra as muestra, recogidas.id_incidencia as id_incidencia, " + _
                "recogidas.incidencia as incidencia, -1 as tipo, recogidas.codigo_muestra as codigo_muestra " + _
                "from recogidas " + _
                "inner join ganaderos on recogidas.codigo_ganadero = ganaderos.codigo " + _
                "inner join rutas on rutas.codigo=ganaderos.codigo_ruta " + _
                "where recogidas.imei=@imei and recogidas.estado <> '0' and recogidas.codigo_ruta <> '0' and ganaderos.codigo_ruta <> '0' " + _
                "union select " + _
                "trasvase.fecha as fecha, trasvase.hora as hora, " + _
                "'' as codigo_ganadero, '' as nombre_ganadero, '' as cif_ganadero, " + _
                "trasvase.litros as litros, '' as codigo_impr, " + _
                "trasvase.depositos as simogan, trasvase.cisterna as cisterna, " + _
                "'' as temperatura, '' as muestra, 0 as id_incidencia, " + _
                "'' as incidencia, trasvase.tipo as tipo," + _
                "'' as codigo_muestra " + _
                "from trasvase where trasvase.imei=@imei2 " + _
                "order by fecha asc, hora asc, tipo asc"

                daDatosInforme = New SqlCeDataAdapter(sql, cn)
                ' Each placeholder needs its own parameter; a missing imei is sent as an empty
                ' string, so only rows whose imei is empty match.
                daDatosInforme.SelectCommand.Parameters.Add(New SqlCeParameter("@imei", If(Variables.imei, String.Empty)))
                daDatosInforme.SelectCommand.Parameters.Add(New SqlCeParameter("@imei2", If(Variables.imei, String.Empty)))
                ' Fill names the result table "trabajo_diario", the name read back below.
                daDatosInforme.Fill(dsDatosInforme, "trabajo_diario")
                daDatosInforme = Nothing
                ' The connection is closed right after loading, before printing starts, so it is
                ' not held open while the printer is busy.
                If Not cn Is Nothing Then
                    If Not cn.State = ConnectionState.Closed Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If
            Catch ex As Exception
                If Not cn Is Nothing Then
                    If Not cn.State = ConnectionState.Closed Then
                        cn.Close()
                    End If
                    cn = Nothing
                End If

            End Try

            dt_trabajo_diario_imprimir = dsDatosInforme.Tables.Item("trabajo_diario")

            ' With no rows, both the detail and summary passes are skipped, and the totals block
            ' still prints three zero values.
            If dt_trabajo_diario_imprimir.Rows.Count > 0 Then

                For i As Integer = 0 To dt_trabajo_diario_imprimir.Rows.Count - 1

                    ' tipo is compared as text: "-1" marks a pickup, and every other value is
                    ' handled as a transfer.
                    Dim tipo_actividad As String = dt_trabajo_diario_imprimir.Rows(i).Item("tipo").ToString()

                    Select Case tipo_actividad
                        Case "-1"
                            ' Only a liters value whose text is exactly "0" is skipped. A stored
                            ' "0.0" becomes "0,0", is not equal to "0", and is printed.
                            If dt_trabajo_diario_imprimir.Rows(i).Item("litros").ToString().Replace(".", ",") <> "0" Then

                                lp.Normal()
                                lp.BoldOn()
                                lp.Write("------------------- RECOGIDA -------------------")
                                lp.BoldOff()
                                lp.NewLine()

                                lp.Normal()
                                lp.Write("RUTA NUM.:")
                                lp.StrikeOutOn()
                                lp.Write(dt_trabajo_diario_imprimir.Rows(i).Item("codigo_impr").ToString())
                                lp.StrikeOutOff()

                                lp.Normal()
                                lp.Write(" HORA:")
                                lp.StrikeOutOn()
                                lp.Write(dt_trabajo_diario_imprimir.Rows(i).Item("hora").ToString())
                                lp.StrikeOutOff()

                                lp.Normal()
                                lp.Write(" DEPOS.:")
                                lp.StrikeOutOn()
                                lp.Write(dt_trabajo_diario_imprimir.Rows(i).Item("cisterna").ToString())
                                lp.StrikeOutOff()

                                lp.NewLine()
                                lp.Normal()
                                lp.Write(" ")
                                lp.NewLine()

                                lp.Normal()
                                lp.Write("EXPLOTACION")
                                lp.NewLine()

                                lp.StrikeOutOn()
                                lp.Write(" " + dt_trabajo_diario_imprimir.Rows(i).Item("codigo_ganadero").ToString() + " " + dt_trabajo_diario_imprimir.Rows(i).Item("nombre_ganadero").ToString())
                                lp.StrikeOutOff()
                                lp.NewLine()

                                lp.Normal()
                                lp.Write(" NIF/CIF:")
                                lp.StrikeOutOn()
                                lp.Write(dt_trabajo_diario_imprimir.Rows(i).Item("cif_ganadero").ToString())
                                lp.StrikeOutOff()

                                lp.Normal()
                                lp.Write(" SIMOGAN:")
                                lp.StrikeOutOn()
                                lp.Write(dt_trabajo_diario_imprimir.Rows(i).Item("simogan").ToString())
                                lp.StrikeOutOff()

                                lp.NewLine()
                                lp.Normal()
                                lp.Write(" CODIGO DE MUESTRA: ")
                                lp.StrikeOutOn()
                                lp.Write(dt_trabajo_diario_imprimir.Rows(i).Item("codigo_muestra").ToString())
                                lp.StrikeOutOff()
                                lp.NewLine()

                                lp.Normal()
                                lp.BoldOn()
                                ' An id_incidencia of "1" prints the measured values with a
                                ' decimal comma, for example 1234.5 printed as 1234,5. Any other
                                ' value prints zero liters and the incidence text, with commas in
                                ' that text replaced by points.
                                If dt_trabajo_diario_imprimir.Rows(i).Item("id_incidencia").ToString() = "1" Then
                                    lp.Write(" LITROS:" + dt_trabajo_diario_imprimir.Rows(i).Item("litros").ToString().Replace(".", ","))
                                    lp.Write("   TEMP(oC).:" + dt_trabajo_diario_imprimir.Rows(i).Item("temperatura").ToString().Replace(".", ","))
                                    te_muestra = "N"
                                    ' The sample flag prints S only when muestra is exactly "1";
                                    ' any other value, including an empty one, prints N.
                                    If dt_trabajo_diario_imprimir.Rows(i).Item("muestra").ToString() = "1" Then
                                        te_muestra = "S"
                                    End If

                                    lp.Write("   MUESTRA:" + te_muestra)

                                Else
                                    lp.Write(" LITROS:0  --INCIDENCIA: " + dt_trabajo_diario_imprimir.Rows(i).Item("incidencia").ToString().Replace(",", "."))
                                End If
                                lp.BoldOff()

                                lp.NewLine()
                                lp.Write(" ")
                                lp.NewLine()
                            End If

                        ' The heading depends on tipo: "0" transfer, "1" link, "2" unload. Any
                        ' other tipo prints no heading but still prints its details.
                        Case Else
                            If dt_trabajo_diario_imprimir.Rows(i).Item("litros").ToString().Replace(".", ",") <> "0" Then
                                lp.Normal()
                                lp.BoldOn()
                                If dt_trabajo_diario_imprimir.Rows(i).Item("tipo").ToString() = "0" Then
                                    lp.Write("------------------- TRASVASE -------------------")
                                ElseIf dt_trabajo_diario_imprimir.Rows(i).Item("tipo").ToString() = "1" Then
                                    lp.Write("------------------- ENLACE -------------------")
                                ElseIf dt_trabajo_diario_imprimir.Rows(i).Item("tipo").ToString() = "2" Then
                                    lp.Write("------------------- DESCARGA -------------------")
                                End If
                                lp.BoldOff()
                                lp.NewLine()

                                lp.Normal()

                                lp.Write("HORA:")
                                lp.StrikeOutOn()
                                lp.Write(dt_trabajo_diario_imprimir.Rows(i).Item("hora").ToString())
                                lp.StrikeOutOff()

                                lp.NewLine()
                                lp.Normal()
                                ' For transfers the cisterna column is shown as the destination
                                ' tank, and simogan holds the trasvase depositos value.
                                lp.Write("CIST.(DESTINO):")
                                lp.StrikeOutOn()
                                lp.Write(dt_trabajo_diario_imprimir.Rows(i).Item("cisterna").ToString())
                                lp.StrikeOutOff()

                                lp.Normal()
                                lp.Write(" LITROS:")
                                lp.StrikeOutOn()
                                lp.Write(dt_trabajo_diario_imprimir.Rows(i).Item("litros").ToString().Replace(".", ","))
                                lp.StrikeOutOff()

                                lp.Normal()
                                lp.Write(" DEPOS.:")
                                lp.StrikeOutOn()
                                lp.Write(dt_trabajo_diario_imprimir.Rows(i).Item("simogan").ToString())
                                lp.StrikeOutOff()
                                lp.NewLine()

                                lp.Write(" ")
                                lp.NewLine()
                            End If

                    End Select
                Next

                ' The second pass goes over the same rows in the same order, one summary line
                ' each, and adds up the totals.
                lp.NewLine()
                lp.Normal()
                lp.BoldOn()
                lp.Write("-------------- RESUMEN RUTA --------------")
                lp.BoldOff()
                lp.NewLine()


                Dim tipo_trasvase2 As String = String.Empty
                For j As Integer = 0 To dt_trabajo_diario_imprimir.Rows.Count - 1

                    ' Reset for every row so a label from a previous transfer never carries over.
                    tipo_trasvase2 = String.Empty

                    Dim tipo_actividad As String = dt_trabajo_diario_imprimir.Rows(j).Item("tipo").ToString()

                    Select Case tipo_actividad
                        Case "-1"
                            If dt_trabajo_diario_imprimir.Rows(j).Item("litros").ToString().Replace(".", ",") <> "0" Then

                                lp.Normal()

                                lp.StrikeOutOn()
                                ' For example, hour 08:30, farmer code 12, name N and liters
                                ' 1500.5 print as "08:30--[12]--N--(1500,5 lts.)".
                                lp.Write(dt_trabajo_diario_imprimir.Rows(j).Item("hora").ToString() + "--[" + dt_trabajo_diario_imprimir.Rows(j).Item("codigo_ganadero").ToString() + "]--" + dt_trabajo_diario_imprimir.Rows(j).Item("nombre_ganadero").ToString() + "--(" + dt_trabajo_diario_imprimir.Rows(j).Item("litros").ToString().Replace(".", ",") + " lts.)")
                                lp.StrikeOutOff()
                                lp.NewLine()
                                Try
                                    ' Commas are turned back into points before conversion. A
                                    ' value that does not convert adds nothing, so one bad row
                                    ' does not stop the report.
                                    total_recogidas = total_recogidas + Convert.ToDouble(dt_trabajo_diario_imprimir.Rows(j).Item("litros").ToString().Replace(",", "."))
                                Catch ex As Exception
                                    total_recogidas = total_recogidas + 0
                                End Try

                            End If

                        Case Else
                            If dt_trabajo_diario_imprimir.Rows(j).Item("litros").ToString().Replace(".", ",") <> "0" Then
                                ' The label defaults to "Trasvase" for tipo 0 and any tipo other
                                ' than 1 or 2.
                                tipo_trasvase2 = "Trasvase"
                                If dt_trabajo_diario_imprimir.Rows(j).Item("tipo").ToString() = "1" Then
                                    tipo_trasvase2 = "Enlace"
                                End If
                                If dt_trabajo_diario_imprimir.Rows(j).Item("tipo").ToString() = "2" Then
                                    tipo_trasvase2 = "Descarga"
                                End If

                                lp.Normal()

                                lp.StrikeOutOn()

                                ' Transfer liters are printed with a leading minus because they
                                ' are subtracted in the balance below.
                                lp.Write(dt_trabajo_diario_imprimir.Rows(j).Item("hora").ToString() + "----[" + dt_trabajo_diario_imprimir.Rows(j).Item("simogan").ToString() + "]----" + tipo_trasvase2 + "----[" + dt_trabajo_diario_imprimir.Rows(j).Item("cisterna").ToString() + "]----" + "(-" + dt_trabajo_diario_imprimir.Rows(j).Item("litros").ToString().Replace(".", ",") + " lts.)")
                                lp.StrikeOutOff()
                                lp.NewLine()
                                Try
                                    total_trasvases = total_trasvases + Convert.ToDouble(dt_trabajo_diario_imprimir.Rows(j).Item("litros").ToString().Replace(",", "."))
                                Catch ex As Exception
                                    total_trasvases = total_trasvases + 0
                                End Try

                            End If
                    End Select
                Next


            End If

            ' The balance is pickups minus transfers, for example 12000 collected and 8000
            ' transferred give 4000. Points in each total are printed as commas.
            total_litros_balance = total_recogidas - total_trasvases
            lp.NewLine()
            lp.NewLine()
            lp.Normal()
            lp.BoldOn()
            lp.Write("------------------- TOTALES -------------------")
            lp.BoldOff()
            lp.NewLine()

            lp.NewLine()
            lp.Normal()
            lp.BoldOn()
            lp.Write("---------- Total Recogidas: " + total_recogidas.ToString.Replace(".", ",") + " LTS.")
            lp.BoldOff()
            lp.NewLine()

            lp.NewLine()
            lp.Normal()
            lp.BoldOn()
            lp.Write("---------- Total Trasvases: " + total_trasvases.ToString.Replace(".", ",") + " LTS.")
            lp.BoldOff()
            lp.NewLine()

            lp.NewLine()
            lp.Normal()
            lp.BoldOn()
            lp.Write("---------- TOTAL LITROS: " + total_litros_balance.ToString.Replace(".", ",") + " LTS.")
            lp.BoldOff()
            lp.NewLine()
            lp.NewLine()


            lp.Normal()
            lp.BoldOn()
            ' Ten blank lines below this heading leave space for the signature above the driver's
            ' name.
            lp.Write("-------------- FIRMA DEL CONDUCTOR --------------")
            lp.BoldOff()
            lp.NewLine()

            lp.Write(" ")
            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()

            lp.Normal()
            lp.StrikeOutOn()

            ' The driver's name and DNI are printed under the signature space, from the same
            ' parameters as the header.
            lp.Write("          [" + nombre_conductor_imprimir + " " + dni_conductor_imprimir + "]")
            lp.StrikeOutOff()
            lp.NewLine()

            lp.Write(" ")
            lp.NewLine()
            lp.Write(" ")

            lp.FormFeed()

            lp.Close()

            Return True
        Catch ex As Exception

            ' Any connection still open is closed before the printer is handled, so a failed
            ' report does not keep the database busy.
            If Not cn Is Nothing Then
                If Not cn.State = ConnectionState.Closed Then
                    cn.Close()
                End If
                cn = Nothing
            End If

            ' The form feed ejects what was already printed. If feeding or closing fails, the
            ' function returns False at once.
            Try
                lp.FormFeed()
                lp.Close()
            Catch ex2 As Exception
                Return False
            End Try


            Return False
        End Try

    End Function

    ''' <summary>
    ''' Prints a delivery receipt with the same parameters and the same layout, line for line, as
    ''' imprimir_comprobante_vacio, from parameter values only. Returns True after FormFeed and
    ''' Close, and False if any printer call throws.
    ''' </summary>
    Public Function imprimir_comprobante(ByVal nombre_comprador As String, ByVal cif_comprador As String, ByVal registro_comprador As String, ByVal codigo_ruta_impr As String, ByVal fecha_ruta As String, ByVal hora_ruta As String, ByVal matricula_camion As String, ByVal remolque_camion As String, ByVal codigo_ganadero As String, ByVal nombre_ganadero As String, ByVal cif_ganadero As String, ByVal simogan_ganadero As String, ByVal cad_litros_temperatura_muestra As String, ByVal cadena_depts As String, ByVal codigo_muestra As String) As Boolean


        Try


            ' A new printer object per receipt; if creating or opening it throws, the catch below
            ' releases it.
            lp = New LinePrinter(Me.printid)

            lp.Open()

            lp.BoldOn()
            lp.DoubleWideOn()
            lp.Write(Variables.cad_titular_informe)
            lp.DoubleWideOff()
            lp.BoldOff()

            lp.Normal()
            lp.NewLine()
            lp.UnderlineOn()
            lp.Write("            COMPROBANTE DE ENTREGA DE LECHE")
            lp.UnderlineOff()
            lp.NewLine()
            lp.NewLine()


            ' Buyer name on its own line, then tax ID and register together on the next line.
            lp.Normal()
            lp.Write("COMPRADOR")
            lp.NewLine()

            lp.StrikeOutOn()
            lp.Write(" " + nombre_comprador)
            lp.StrikeOutOff()

            lp.NewLine()

            lp.Normal()
            lp.Write(" NIF/CIF: ")
            lp.StrikeOutOn()
            lp.Write(cif_comprador)
            lp.StrikeOutOff()

            lp.Normal()
            lp.Write(" REGISTRO: ")
            lp.StrikeOutOn()
            lp.Write(registro_comprador)
            lp.StrikeOutOff()
            lp.NewLine()

            lp.Normal()
            lp.Write(" ")
            lp.NewLine()


            lp.Normal()
            lp.Write("RUTA NUM.: ")
            lp.StrikeOutOn()
            lp.Write(codigo_ruta_impr)
            lp.StrikeOutOff()

            lp.Normal()
            lp.Write(" FECHA: ")
            lp.StrikeOutOn()
            lp.Write(fecha_ruta)
            lp.StrikeOutOff()

            lp.Normal()
            lp.Write(" HORA: ")
            lp.StrikeOutOn()
            lp.Write(hora_ruta)
            lp.StrikeOutOff()
            lp.NewLine()


            lp.Normal()
            lp.Write("MATRICULA: ")
            lp.StrikeOutOn()
            lp.Write(matricula_camion)
            lp.StrikeOutOff()

            lp.Normal()
            lp.Write(" CISTERNA: ")
            lp.StrikeOutOn()
            lp.Write(remolque_camion)
            lp.StrikeOutOff()

            lp.Normal()
            lp.Write(" DEPSTS.: ")
            lp.StrikeOutOn()
            lp.Write(cadena_depts)
            lp.StrikeOutOff()
            lp.NewLine()

            lp.Normal()
            lp.Write(" ")
            lp.NewLine()


            ' Farm code and name are joined by a space on one strike-out line, followed by tax ID,
            ' SIMOGAN and sample code.
            lp.Normal()
            lp.Write("EXPLOTACION")
            lp.NewLine()

            lp.StrikeOutOn()
            lp.Write(" " + codigo_ganadero + " " + nombre_ganadero)
            lp.StrikeOutOff()

            lp.NewLine()

            lp.Normal()
            lp.Write(" NIF/CIF: ")
            lp.StrikeOutOn()
            lp.Write(cif_ganadero)
            lp.StrikeOutOff()

            lp.Normal()
            lp.Write(" SIMOGAN: ")
            lp.StrikeOutOn()
            lp.Write(simogan_ganadero)
            lp.StrikeOutOff()
            lp.NewLine()

            lp.Normal()
            lp.Write(" CODIGO DE MUESTRA: ")
            lp.StrikeOutOn()
            lp.Write(codigo_muestra)
            lp.StrikeOutOff()
            lp.NewLine()


            lp.Normal()
            lp.Write(" ")
            lp.NewLine()

            lp.BoldOn()
            lp.Write("LITROS    ")
            lp.Write("TEMPERATURA    ")
            lp.Write("MUESTRA")
            lp.BoldOff()

            lp.NewLine()

            lp.BoldOn()
            ' The caller's preformatted liters, temperature and sample string is printed bold
            ' under the fixed-width headings.
            lp.Write(cad_litros_temperatura_muestra)

            lp.BoldOff()
            lp.NewLine()


            lp.NewLine()
            lp.NewLine()
            lp.NewLine()

            ' The page is fed before Close so the whole receipt leaves the printer.
            lp.FormFeed()

            lp.Close()

            Return True
        Catch ex As Exception
            ' The printer opened for this receipt is released, so the next print can open it.
            Try
                ' A failure while closing is ignored so the function always returns False once the
                ' print has failed.
                lp.Close()
            Catch ex2 As Exception
            End Try
            Return False
        End Try

    End Function

End Class
