' Prints fixed receipts and reports on a line printer through the Intermec LinePrinter class, with
' every value written into the code as literal text. All three printing methods follow one
' pattern: create a LinePrinter from a printer name, Open it, send text with style toggles and
' NewLine calls, then end the page with FormFeed and Close. On any exception, a nested Try closes
' the printer and a message box asks the user to check that the printer is on and connected. The
' lp field is the only state the methods share, and each method replaces it with a new instance.
' Button1 runs the encoding test, and the route report is the one public printing method.
Imports Intermec.Print
Imports System.Text

Public Class frmImprimir

    ''' <summary>
    ''' Holds whichever LinePrinter the most recent printing method created, and each Catch block
    ''' closes the instance held here. If a constructor throws, lp keeps its earlier value or stays
    ''' Nothing.
    ''' </summary>
    Private lp As LinePrinter
    ''' <summary>
    ''' Printer name read only by imprimir_informe. imprimir and imprimir_test each declare their
    ''' own local name with the same text, so changing this field changes only the report.
    ''' </summary>
    Dim printid As String = "PR2Bt_37COL"
    Dim PrinterList(,) As String
    Dim columns As Integer

    ''' <summary>
    ''' Prints a one-page collection receipt: a logo bitmap, then the buyer, route, truck and farm
    ''' blocks, and the delivered litres with the sample flag. The page ends with three NewLine
    ''' calls and a FormFeed.
    ''' </summary>
    Private Sub imprimir()
        Dim strPrinterName As String = "PR2Bt_37COL"
        Try
            ' Open must succeed before any Write. If this or any later call throws, control jumps
            ' to the Catch. The rest of the page, including FormFeed, is then not sent, and the
            ' Catch closes the printer.
            lp = New LinePrinter(strPrinterName)
            lp.Open()
            Dim bExist As Boolean = False
            Dim _CodeBase As String
            ' The path of the running assembly. Everything up to its last directory separator is
            ' the application folder, for example "\Program Files\App\App.exe" gives "\Program
            ' Files\App".
            _CodeBase = System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase
            Dim dir As String
            ' If CodeBase holds no directory separator, LastIndexOf returns -1 and Substring(0,
            ' -1) throws. The Catch below handles that, so no page is printed and the error
            ' message appears.
            dir = _CodeBase.Substring(0, _CodeBase.LastIndexOf(IO.Path.DirectorySeparatorChar))


            bExist = IO.File.Exists(dir + "\Resources\logo_impresion.bmp")

            ' The resource path is joined with a literal backslash, because dir never ends in a
            ' separator. The same string is checked on the line before, but the bitmap is
            ' requested either way.
            lp.Bitmap(0, 14, 44, dir + "\Resources\logo_impresion.bmp")

            lp.NewLine()
            lp.NewLine()
            ' Each field uses the same sequence: Normal resets the style, the label is written,
            ' and the value is wrapped in StrikeOutOn and StrikeOutOff. Keep each On paired with
            ' its Off so a style does not carry over into the next label.
            lp.[Normal]()
            lp.Write("COMPRADOR")
            lp.NewLine()
            lp.StrikeOutOn()
            lp.Write(" LACTEOS MODELO,S.L.")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write(" NIF/CIF: ")
            lp.StrikeOutOn()
            lp.Write("B00000001")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write(" REGISTRO: ")
            lp.StrikeOutOn()
            lp.Write("150000001")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            ' Separator of 37 dashes. The other separators in this receipt use the same width.
            lp.Write("-------------------------------------")
            lp.NewLine()
            lp.[Normal]()
            lp.Write("RUTA NUM.: ")
            lp.StrikeOutOn()
            lp.Write("TRM-003")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write(" FECHA: ")
            lp.StrikeOutOn()
            lp.Write("11/09/2012")
            lp.StrikeOutOff()
            ' No NewLine comes between the date and the time, so HORA and its value print on the
            ' same line as FECHA.
            lp.[Normal]()
            lp.Write(" HORA: ")
            lp.StrikeOutOn()
            lp.Write("06:36")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write(" MATRICULA: ")
            lp.StrikeOutOn()
            lp.Write("0000AAA")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write(" CISTERNA: ")
            lp.StrikeOutOn()
            lp.Write("0476793")
            lp.StrikeOutOff()

            lp.NewLine()
            lp.[Normal]()
            lp.Write("-------------------------------------")
            lp.NewLine()
            lp.[Normal]()
            lp.Write("EXPLOTACION")
            lp.NewLine()
            lp.StrikeOutOn()
            lp.Write(" 0000001 GARCIA LOPEZ ANA")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write(" NIF/CIF: ")
            lp.StrikeOutOn()
            lp.Write("000000000A")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write(" SIMOGAN: ")
            lp.StrikeOutOn()
            lp.Write("ES00000000000001")
            lp.StrikeOutOff()


            lp.NewLine()
            lp.[Normal]()
            lp.Write("-------------------------------------")
            lp.NewLine()
            ' The header is "LITROS ENTREGADOS" plus three spaces, which is 20 characters before
            ' MUESTRA. Below it, "46" plus 18 spaces also fills 20 characters, so "S" lands in
            ' column 21 under the M. Changing the litres text means changing the padding to match.
            lp.BoldOn()
            lp.Write("LITROS ENTREGADOS   ")
            lp.Write("MUESTRA")
            lp.BoldOff()
            lp.NewLine()
            lp.BoldOn()
            lp.Write("46")
            lp.Write("                  ")
            lp.Write("S")
            lp.BoldOff()
            lp.NewLine()
            lp.NewLine()
            lp.NewLine()

            ' FormFeed ends the page before Close releases the printer. Both calls sit inside the
            ' Try, so a failure at either point goes to the Catch.
            lp.FormFeed()
            lp.Close()

        Catch ex As Exception
            ' The printer is released and the driver told, so the print can be tried again.
            Try
                ' lp may be Nothing, or an instance that never opened, if the constructor or Open
                ' threw. The empty inner Catch swallows any error from this Close so that the
                ' message box below is still shown.
                lp.Close()
            Catch ex2 As Exception
            End Try
            ' Shows a single OK-button message in Spanish asking the user to switch on and connect
            ' the printer before retrying. Control then returns to the caller with nothing
            ' reported back.
            BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Ha ocurrido un error al intentar imprimir el comprobante. Antes de volver a imprimir el comprobante asegurese de tener la impresora encendida y conectada.", "Error de impresión", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
        End Try

    End Sub

#Region "Diseñador de Windows Forms "

    Private Sub frmImprimir_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Prints a multi-section route report with no page breaks in between. It has a double-wide
    ''' title, an underlined report line, the buyer with an indented address, four RECOGIDA blocks,
    ''' one TRASVASE and one ENLACE block placed between them, and a signature area. It uses the
    ''' printid field as the printer name, and handles errors the same way as the other printing
    ''' methods.
    ''' </summary>
    Public Sub imprimir_informe()

        Try
            lp = New LinePrinter(printid)
            lp.Open()

            lp.NewLine()
            lp.BoldOn()
            ' Bold and double-wide are turned on together and off in reverse order, and Normal
            ' follows to reset any remaining style before the next line.
            lp.DoubleWideOn()
            lp.Write("    DISTRIBUCIONES EJEMPLO")
            lp.DoubleWideOff()
            lp.BoldOff()
            lp.[Normal]()

            lp.NewLine()

            ' The title line is written with its leading spaces inside the underlined text.
            lp.UnderlineOn()
            lp.Write("            INFORME DE RUTA [17/06/2013 12:58:15]")

            lp.UnderlineOff()
            lp.NewLine()

            lp.NewLine()
            lp.[Normal]()
            lp.Write("PRODUCTO TRASPORTADO: ")
            lp.StrikeOutOn()
            lp.Write("LECHE")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("COMPRADOR: ")
            lp.StrikeOutOn()
            lp.Write("DISTRIBUCIONES EJEMPLO, S.L.")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()

            ' Each of the three address lines starts with 11 spaces and is wrapped in its own
            ' StrikeOutOn and StrikeOutOff pair.
            lp.StrikeOutOn()


            lp.Write("           CALLE EJEMPLO, S/N - VILLA EJEMPLO")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.StrikeOutOn()
            lp.Write("           00000 MUNICIPIO")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.StrikeOutOn()
            lp.Write("           PROVINCIA")
            lp.StrikeOutOff()

            lp.NewLine()
            lp.[Normal]()
            lp.Write(" NIF/CIF:  ")
            lp.StrikeOutOn()
            lp.Write("B00000002")
            lp.StrikeOutOff()

            lp.NewLine()
            lp.[Normal]()
            lp.Write(" REGISTRO: ")
            lp.StrikeOutOn()
            lp.Write("150000002")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.NewLine()
            lp.[Normal]()
            lp.BoldOn()
            ' This bold section divider is 48 characters: 19 dashes, a space, RECOGIDA, a space
            ' and 19 dashes. That is wider than the 37-dash separator in imprimir.
            lp.Write("------------------- RECOGIDA -------------------")
            lp.BoldOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("RUTA NUM.: ")
            lp.StrikeOutOn()
            lp.Write("TRM-0003")
            lp.StrikeOutOff()
            ' No NewLine is written between the fields, so route, date and time share one line, as
            ' do the plate, tank and DEPOS fields below.
            lp.[Normal]()
            lp.Write(" FECHA: ")
            lp.StrikeOutOn()
            lp.Write("04/06/2013")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" HORA: ")
            lp.StrikeOutOn()
            lp.Write("05:45")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("MATRICULA: ")
            lp.StrikeOutOn()
            lp.Write("0000BBB")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" CISTERNA: ")
            lp.StrikeOutOn()
            lp.Write("59143")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" DEPOS.: ")
            lp.StrikeOutOn()
            lp.Write("1,2")
            lp.StrikeOutOff()

            lp.NewLine()
            lp.[Normal]()
            lp.Write("CONDUCTOR: ")
            lp.StrikeOutOn()
            lp.Write("JUAN PEREZ GOMEZ 00000000T")
            lp.StrikeOutOff()

            lp.NewLine()
            lp.[Normal]()
            ' A single space followed by NewLine forms a spacer line before the farm block. This
            ' pair of calls is repeated throughout the report.
            lp.Write(" ")

            lp.NewLine()
            lp.[Normal]()
            lp.Write("EXPLOTACION")
            lp.NewLine()
            lp.StrikeOutOn()
            lp.Write(" 50000 MARTIN RUIZ ELENA")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write(" NIF/CIF: ")
            lp.StrikeOutOn()
            lp.Write("000000001M")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" SIMOGAN: ")
            lp.StrikeOutOn()
            lp.Write("ES00000000000002")
            lp.StrikeOutOff()



            lp.NewLine()
            lp.[Normal]()
            lp.BoldOn()

            ' Litres, temperature and sample flag are three Writes with no NewLine between them,
            ' so they print as one bold line. The decimal commas are part of the literal text.
            lp.Write(" LITROS: 453,32")
            lp.Write("   TEMP(oC).: 4,32")
            lp.Write("   MUESTRA: S")

            lp.BoldOff()
            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()

            ' This RECOGIDA block has the same text and calls as the one above, and there are four
            ' such copies in total. A layout change to a collection block has to be made in each
            ' copy.
            lp.[Normal]()
            lp.BoldOn()
            lp.Write("------------------- RECOGIDA -------------------")
            lp.BoldOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("RUTA NUM.: ")
            lp.StrikeOutOn()
            lp.Write("TRM-0003")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" FECHA: ")
            lp.StrikeOutOn()
            lp.Write("04/06/2013")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" HORA: ")
            lp.StrikeOutOn()
            lp.Write("05:45")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("MATRICULA: ")
            lp.StrikeOutOn()
            lp.Write("0000BBB")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" CISTERNA: ")
            lp.StrikeOutOn()
            lp.Write("59143")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" DEPOS.: ")
            lp.StrikeOutOn()
            lp.Write("1,2")
            lp.StrikeOutOff()

            lp.NewLine()
            lp.[Normal]()
            lp.Write("CONDUCTOR: ")
            lp.StrikeOutOn()
            lp.Write("JUAN PEREZ GOMEZ 00000000T")
            lp.StrikeOutOff()

            lp.NewLine()
            lp.[Normal]()
            lp.Write(" ")

            lp.NewLine()
            lp.[Normal]()
            lp.Write("EXPLOTACION")
            lp.NewLine()
            lp.StrikeOutOn()
            lp.Write(" 50000 MARTIN RUIZ ELENA")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write(" NIF/CIF: ")
            lp.StrikeOutOn()
            lp.Write("000000001M")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" SIMOGAN: ")
            lp.StrikeOutOn()
            lp.Write("ES00000000000002")
            lp.StrikeOutOff()

            lp.NewLine()
            lp.[Normal]()
            lp.BoldOn()

            lp.Write(" LITROS: 453,32")
            lp.Write("   TEMP(oC).: 4,32")
            lp.Write("   MUESTRA: S")

            lp.BoldOff()
            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()

            lp.[Normal]()
            lp.BoldOn()
            ' The TRASVASE block uses a different set of fields: driver, a combined date and time,
            ' origin plate and tank, destination, litres and DEPOS. The origin fields and the
            ' destination fields each share one line.
            lp.Write("------------------- TRASVASE -------------------")
            lp.BoldOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("CONDUCTOR: ")
            lp.StrikeOutOn()
            lp.Write("JUAN PEREZ GOMEZ 00000000T")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("FECHA: ")
            lp.StrikeOutOn()
            lp.Write("04/06/13 05:45")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("MAT.(ORIGEN): ")
            lp.StrikeOutOn()
            lp.Write("0000BBB")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" CIST.(ORIGEN): ")
            lp.StrikeOutOn()
            lp.Write("59143")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("CIST.(DESTINO): ")
            lp.StrikeOutOn()
            lp.Write("0000CCC")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" LITROS: ")
            lp.StrikeOutOn()
            lp.Write("6914,33")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" DEPOS.: ")
            lp.StrikeOutOn()
            lp.Write("1,3")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()

            lp.[Normal]()
            lp.BoldOn()
            lp.Write("------------------- RECOGIDA -------------------")
            lp.BoldOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("RUTA NUM.: ")
            lp.StrikeOutOn()
            lp.Write("TRM-0003")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" FECHA: ")
            lp.StrikeOutOn()
            lp.Write("04/06/2013")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" HORA: ")
            lp.StrikeOutOn()
            lp.Write("05:45")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("MATRICULA: ")
            lp.StrikeOutOn()
            lp.Write("0000BBB")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" CISTERNA: ")
            lp.StrikeOutOn()
            lp.Write("59143")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" DEPOS.: ")
            lp.StrikeOutOn()
            lp.Write("1,2")
            lp.StrikeOutOff()

            lp.NewLine()
            lp.[Normal]()
            lp.Write("CONDUCTOR: ")
            lp.StrikeOutOn()
            lp.Write("JUAN PEREZ GOMEZ 00000000T")
            lp.StrikeOutOff()

            lp.NewLine()
            lp.[Normal]()
            lp.Write(" ")

            lp.NewLine()
            lp.[Normal]()
            lp.Write("EXPLOTACION")
            lp.NewLine()
            lp.StrikeOutOn()
            lp.Write(" 50000 MARTIN RUIZ ELENA")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write(" NIF/CIF: ")
            lp.StrikeOutOn()
            lp.Write("000000001M")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" SIMOGAN: ")
            lp.StrikeOutOn()
            lp.Write("ES00000000000002")
            lp.StrikeOutOff()

            lp.NewLine()
            lp.[Normal]()
            lp.BoldOn()

            lp.Write(" LITROS: 453,32")
            lp.Write("   TEMP(oC).: 4,32")
            lp.Write("   MUESTRA: S")

            lp.BoldOff()
            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()



            lp.[Normal]()
            lp.BoldOn()
            ' The ENLACE divider is 46 characters, against 48 for the RECOGIDA dividers, and its
            ' fields repeat the TRASVASE layout.
            lp.Write("------------------- ENLACE -------------------")
            lp.BoldOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("CONDUCTOR: ")
            lp.StrikeOutOn()
            lp.Write("JUAN PEREZ GOMEZ 00000000T")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("FECHA: ")
            lp.StrikeOutOn()
            lp.Write("04/06/13 05:45")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("MAT.(ORIGEN): ")
            lp.StrikeOutOn()
            lp.Write("0000BBB")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" CIST.(ORIGEN): ")
            lp.StrikeOutOn()
            lp.Write("59143")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("CIST.(DESTINO): ")
            lp.StrikeOutOn()
            lp.Write("0000CCC")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" LITROS: ")
            lp.StrikeOutOn()
            lp.Write("6914,33")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" DEPOS.: ")
            lp.StrikeOutOn()
            lp.Write("1,3")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()

            lp.[Normal]()
            lp.BoldOn()
            lp.Write("------------------- RECOGIDA -------------------")
            lp.BoldOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("RUTA NUM.: ")
            lp.StrikeOutOn()
            lp.Write("TRM-0003")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" FECHA: ")
            lp.StrikeOutOn()
            lp.Write("04/06/2013")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" HORA: ")
            lp.StrikeOutOn()
            lp.Write("05:45")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write("MATRICULA: ")
            lp.StrikeOutOn()
            lp.Write("0000BBB")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" CISTERNA: ")
            lp.StrikeOutOn()
            lp.Write("59143")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" DEPOS.: ")
            lp.StrikeOutOn()
            lp.Write("1,2")
            lp.StrikeOutOff()

            lp.NewLine()
            lp.[Normal]()
            lp.Write("CONDUCTOR: ")
            lp.StrikeOutOn()
            lp.Write("JUAN PEREZ GOMEZ 00000000T")
            lp.StrikeOutOff()

            lp.NewLine()
            lp.[Normal]()
            lp.Write(" ")

            lp.NewLine()
            lp.[Normal]()
            lp.Write("EXPLOTACION")
            lp.NewLine()
            lp.StrikeOutOn()
            lp.Write(" 50000 MARTIN RUIZ ELENA")
            lp.StrikeOutOff()
            lp.NewLine()
            lp.[Normal]()
            lp.Write(" NIF/CIF: ")
            lp.StrikeOutOn()
            lp.Write("000000001M")
            lp.StrikeOutOff()
            lp.[Normal]()
            lp.Write(" SIMOGAN: ")
            lp.StrikeOutOn()
            lp.Write("ES00000000000002")
            lp.StrikeOutOff()

            lp.NewLine()
            lp.[Normal]()
            lp.BoldOn()

            lp.Write(" LITROS: 453,32")
            lp.Write("   TEMP(oC).: 4,32")
            lp.Write("   MUESTRA: S")

            lp.BoldOff()
            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()



            lp.[Normal]()
            lp.BoldOn()
            ' The signature header is 49 characters long: 14 dashes, a space, the 19-character
            ' title, a space and 14 dashes.
            lp.Write("-------------- FIRMA DEL CONDUCTOR --------------")
            lp.BoldOff()


            ' Ten pairs of a space and a NewLine leave blank lines below the signature header
            ' before the name is printed.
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

            lp.[Normal]()
            ' Sixteen spaces indent the bracketed name, which follows on the same line.
            lp.Write("                ")
            lp.StrikeOutOn()
            lp.Write("[JUAN PEREZ GOMEZ 00000000T]")
            lp.StrikeOutOff()

            lp.NewLine()
            lp.Write(" ")
            lp.NewLine()
            lp.Write(" ")


            ' FormFeed comes only after the last spacer line. Any exception raised earlier skips
            ' it, and the Catch closes the printer.
            lp.FormFeed()
            lp.Close()


        Catch ex As Exception
            ' The printer is released and the driver told, so the print can be tried again.
            Try
                ' Same as in imprimir: if lp is Nothing or never opened, the swallowed exception
                ' lets the message box appear anyway.
                lp.Close()
            Catch ex2 As Exception
            End Try
            BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Ha ocurrido un error al intentar imprimir el informe. Antes de volver a imprimir el informe asegurese de tener la impresora encendida y conectada.", "Error de impresión", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one accented test string to the printer three times, each in a different byte form, so
    ''' the printed results can be compared line by line. It runs only from Button1.
    ''' </summary>
    Private Sub imprimir_test()

        Dim strPrinterName As String = "PR2Bt_37COL"
        Try
            lp = New LinePrinter(strPrinterName)
            lp.Open()

            Dim texto As String
            texto = "Üacus se€ dui congée ÁigníÍsim. P¿aselÉus vulputate graváda urna. IútÓgór cóñáúctátuÑ hÚndrérít fÓái¿ id sagñttis."


            lp.Normal()
            ' Base64 output uses only ASCII letters, digits, "+", "/" and "=". Every 3 bytes
            ' become 4 characters, so 120 bytes would print as 160 characters.
            lp.Write(Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(texto)))
            lp.NewLine()
            lp.Normal()
            ' Sends the raw bytes of the device's default ANSI code page. Characters that code
            ' page cannot represent are replaced during encoding, before they reach the printer.
            lp.Write(System.Text.Encoding.Default.GetBytes(texto))
            lp.NewLine()
            lp.Normal()
            ' UTF-8 uses two bytes for accented Latin letters such as "é" and three for "€". This
            ' Write therefore sends more bytes than the default-code-page line for the same text.
            lp.Write(System.Text.Encoding.UTF8.GetBytes(texto))
            lp.NewLine()

            lp.FormFeed()
            lp.Close()


        Catch ex As Exception
            ' The printer is released and the driver told, so the print can be tried again.
            Try
                ' Same cleanup as the other two Catch blocks: errors from closing a printer that
                ' is Nothing or never opened are ignored.
                lp.Close()
            Catch ex2 As Exception
            End Try
            BribeRia.SenseSDK.DrawingCE.SenseAPIs.SenseMessageBox.Show("Ha ocurrido un error al intentar imprimir. Antes de volver a imprimir asegurese de tener la impresora encendida y conectada.", "Error de impresión", BribeRia.SenseSDK.SenseMessageBoxButtons.OK)
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Button1 starts only the encoding test. The receipt and the report are not started from this
    ''' form's buttons.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        imprimir_test()
    End Sub
End Class
