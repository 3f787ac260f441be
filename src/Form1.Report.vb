Imports System.Xml
Imports Microsoft.Office.Interop
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads every .xml file in the chosen folder and routes each invoice to sheets by
    ''' TipoDeComprobante and MetodoPago. It also appends CSV rows, adds totals, formats each sheet,
    ''' saves the workbook and opens it. The parsed values live in variables declared outside this
    ''' Sub and are shared from one file to the next.
    ''' </summary>
    Sub hoja()
        ' Starts a separate Excel process through COM automation. The shown code never makes it
        ' visible, and it ends it with Quit, either on cancel or after saving. The On Error Resume
        ' Next below is not yet in force here, so a machine without Excel raises this line's error
        ' to the caller instead of skipping it.
        Dim xlApp As New Excel.Application
        ' Assigned once by Workbooks.Add and then used for every sheet write, the totals, the
        ' formatting and SaveAs. It is set to Nothing only after Quit.
        Dim xlWorkBook As Excel.Workbook

        ' fila1 to fila7 hold the next row for Sheets(1) to Sheets(7). Rows are written at fila +
        ' 3, so a counter of 1 means row 4 and rows 2-3 stay blank under the header. fila9 is the
        ' next fuel detail row on Sheets(8), and fila10 is the row for the next fuel invoice
        ' header.
        Dim fila1, fila2, fila3, fila4, fila5, fila6, fila7, fila9, fila10 As Long

        ' Workbooks.Add returns the new workbook and makes it the active one, which the
        ' ActiveSheet rename below relies on. Failures from here on are still raised, because the
        ' error handler starts only after the dialog is created.
        xlWorkBook = xlApp.Workbooks.Add
        ' Created on every call but shown only when myStream is empty. On later calls that reuse a
        ' stored path, it is built and never displayed.
        Dim FolderBrowserDialog1 As New FolderBrowserDialog
        ' From here to the end of the Sub, any statement that throws is skipped and the next one
        ' runs. A missing attribute, a non-numeric amount or a failing Excel call leaves the
        ' variable or cell unchanged instead of stopping the run.
        On Error Resume Next
        ' Show the FolderBrowserDialog.

        If String.IsNullOrEmpty(myStream) Then
            ' The folder is asked for only when myStream is empty; a path already in myStream is
            ' reused without prompting.
            If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' myStream is state held outside this Sub. It fixes the folder that is searched,
                ' the CSV path and the workbook path. It stays set after the call returns, which
                ' is why later calls skip the prompt.
                myStream = FolderBrowserDialog1.SelectedPath
            Else
                ' Cancelled: nothing is written, rather than into the drive root.
                xlApp.Quit()
                ' This exit happens before any sheet is named, any CSV line is written or any
                ' counter is set. The empty workbook goes away with the Excel instance.
                Exit Sub
            End If
        End If

        ' The sheet active in the new workbook becomes Combustible; every later Add pushes it one
        ' place right, to index 8.
        xlWorkBook.ActiveSheet.Name = "Combustible"

        xlWorkBook.Worksheets.Add.Name = "NOMINAS"

        xlWorkBook.Worksheets.Add.Name = "COMPLEMENTO DE PAGO"

        xlWorkBook.Worksheets.Add.Name = "PAGO"

        xlWorkBook.Worksheets.Add.Name = "PPD"

        xlWorkBook.Worksheets.Add.Name = "PUE"

        xlWorkBook.Worksheets.Add.Name = "PUE Y PAGO"

        xlWorkBook.Worksheets.Add.Name = "TODOS"


        ' Headers go in row 1; data rows start at row 4.
        xlWorkBook.Sheets(1).cells(1, 1) = "UUID"
        ' Sheets(1) to Sheets(5) get the same 23 headers because each receives the same row
        ' layout. Identity fields go in A-K, the eight amounts in L (12) through S (19), then
        ' payment form, method, currency and exchange rate in T-W. The SUM formulas and the number
        ' formats further down depend on the amounts staying in L-S.
        xlWorkBook.Sheets(1).cells(1, 2) = "FOLIO"
        xlWorkBook.Sheets(1).cells(1, 3) = "FECHA"
        xlWorkBook.Sheets(1).cells(1, 4) = "TIPO CFDI"
        xlWorkBook.Sheets(1).cells(1, 5) = "ESTADO"
        xlWorkBook.Sheets(1).cells(1, 6) = "RFC EMISOR"
        xlWorkBook.Sheets(1).cells(1, 7) = "NOMBRE EMISOR"
        xlWorkBook.Sheets(1).cells(1, 8) = "Lugar Expedicion"
        xlWorkBook.Sheets(1).cells(1, 9) = "RFC RECEPTOR"
        xlWorkBook.Sheets(1).cells(1, 10) = "NOMBRE RECEPTOR"
        xlWorkBook.Sheets(1).cells(1, 11) = "DESCRIPCION"
        xlWorkBook.Sheets(1).cells(1, 12) = "SUBTOTAL"
        xlWorkBook.Sheets(1).cells(1, 13) = "DESCUENTO"
        xlWorkBook.Sheets(1).cells(1, 14) = "IVA"
        xlWorkBook.Sheets(1).cells(1, 15) = "IEPS"
        xlWorkBook.Sheets(1).cells(1, 16) = "IVA RETENIDO"
        xlWorkBook.Sheets(1).cells(1, 17) = "ISR RETENIDO"
        xlWorkBook.Sheets(1).cells(1, 18) = "ISH/IMPLOC"
        xlWorkBook.Sheets(1).cells(1, 19) = "TOTAL"
        xlWorkBook.Sheets(1).cells(1, 20) = "FormaDePago"
        xlWorkBook.Sheets(1).cells(1, 21) = "Método de pago"
        xlWorkBook.Sheets(1).cells(1, 22) = "Moneda"
        xlWorkBook.Sheets(1).cells(1, 23) = "Tipo de Cambio"

        ' Sheets(2) is PUE Y PAGO. Its headers must match the 23-column row written there for PUE
        ' files and type P receipts.
        xlWorkBook.Sheets(2).cells(1, 1) = "UUID"
        xlWorkBook.Sheets(2).cells(1, 2) = "FOLIO"
        xlWorkBook.Sheets(2).cells(1, 3) = "FECHA"
        xlWorkBook.Sheets(2).cells(1, 4) = "TIPO CFDI"
        xlWorkBook.Sheets(2).cells(1, 5) = "ESTADO"
        xlWorkBook.Sheets(2).cells(1, 6) = "RFC EMISOR"
        xlWorkBook.Sheets(2).cells(1, 7) = "NOMBRE EMISOR"
        xlWorkBook.Sheets(2).cells(1, 8) = "Lugar Expedicion"
        xlWorkBook.Sheets(2).cells(1, 9) = "RFC RECEPTOR"
        xlWorkBook.Sheets(2).cells(1, 10) = "NOMBRE RECEPTOR"
        xlWorkBook.Sheets(2).cells(1, 11) = "DESCRIPCION"
        xlWorkBook.Sheets(2).cells(1, 12) = "SUBTOTAL"
        xlWorkBook.Sheets(2).cells(1, 13) = "DESCUENTO"
        xlWorkBook.Sheets(2).cells(1, 14) = "IVA"
        xlWorkBook.Sheets(2).cells(1, 15) = "IEPS"
        xlWorkBook.Sheets(2).cells(1, 16) = "IVA RETENIDO"
        xlWorkBook.Sheets(2).cells(1, 17) = "ISR RETENIDO"
        xlWorkBook.Sheets(2).cells(1, 18) = "ISH/IMPLOC"
        xlWorkBook.Sheets(2).cells(1, 19) = "TOTAL"
        xlWorkBook.Sheets(2).cells(1, 20) = "FormaDePago"
        xlWorkBook.Sheets(2).cells(1, 21) = "Método de pago"
        xlWorkBook.Sheets(2).cells(1, 22) = "Moneda"
        xlWorkBook.Sheets(2).cells(1, 23) = "Tipo de Cambio"

        xlWorkBook.Sheets(3).cells(1, 1) = "UUID"
        xlWorkBook.Sheets(3).cells(1, 2) = "FOLIO"
        xlWorkBook.Sheets(3).cells(1, 3) = "FECHA"
        xlWorkBook.Sheets(3).cells(1, 4) = "TIPO CFDI"
        xlWorkBook.Sheets(3).cells(1, 5) = "ESTADO"
        xlWorkBook.Sheets(3).cells(1, 6) = "RFC EMISOR"
        xlWorkBook.Sheets(3).cells(1, 7) = "NOMBRE EMISOR"
        xlWorkBook.Sheets(3).cells(1, 8) = "Lugar Expedicion"
        xlWorkBook.Sheets(3).cells(1, 9) = "RFC RECEPTOR"
        xlWorkBook.Sheets(3).cells(1, 10) = "NOMBRE RECEPTOR"
        xlWorkBook.Sheets(3).cells(1, 11) = "DESCRIPCION"
        xlWorkBook.Sheets(3).cells(1, 12) = "SUBTOTAL"
        xlWorkBook.Sheets(3).cells(1, 13) = "DESCUENTO"
        xlWorkBook.Sheets(3).cells(1, 14) = "IVA"
        xlWorkBook.Sheets(3).cells(1, 15) = "IEPS"
        xlWorkBook.Sheets(3).cells(1, 16) = "IVA RETENIDO"
        xlWorkBook.Sheets(3).cells(1, 17) = "ISR RETENIDO"
        xlWorkBook.Sheets(3).cells(1, 18) = "ISH/IMPLOC"
        xlWorkBook.Sheets(3).cells(1, 19) = "TOTAL"
        xlWorkBook.Sheets(3).cells(1, 20) = "FormaDePago"
        xlWorkBook.Sheets(3).cells(1, 21) = "Método de pago"
        xlWorkBook.Sheets(3).cells(1, 22) = "Moneda"
        xlWorkBook.Sheets(3).cells(1, 23) = "Tipo de Cambio"
        xlWorkBook.Sheets(4).cells(1, 1) = "UUID"
        xlWorkBook.Sheets(4).cells(1, 2) = "FOLIO"
        xlWorkBook.Sheets(4).cells(1, 3) = "FECHA"
        xlWorkBook.Sheets(4).cells(1, 4) = "TIPO CFDI"
        xlWorkBook.Sheets(4).cells(1, 5) = "ESTADO"
        xlWorkBook.Sheets(4).cells(1, 6) = "RFC EMISOR"
        xlWorkBook.Sheets(4).cells(1, 7) = "NOMBRE EMISOR"
        xlWorkBook.Sheets(4).cells(1, 8) = "Lugar Expedicion"
        xlWorkBook.Sheets(4).cells(1, 9) = "RFC RECEPTOR"
        xlWorkBook.Sheets(4).cells(1, 10) = "NOMBRE RECEPTOR"
        xlWorkBook.Sheets(4).cells(1, 11) = "DESCRIPCION"
        xlWorkBook.Sheets(4).cells(1, 12) = "SUBTOTAL"
        xlWorkBook.Sheets(4).cells(1, 13) = "DESCUENTO"
        xlWorkBook.Sheets(4).cells(1, 14) = "IVA"
        xlWorkBook.Sheets(4).cells(1, 15) = "IEPS"
        xlWorkBook.Sheets(4).cells(1, 16) = "IVA RETENIDO"
        xlWorkBook.Sheets(4).cells(1, 17) = "ISR RETENIDO"
        xlWorkBook.Sheets(4).cells(1, 18) = "ISH/IMPLOC"
        xlWorkBook.Sheets(4).cells(1, 19) = "TOTAL"
        xlWorkBook.Sheets(4).cells(1, 20) = "FormaDePago"
        xlWorkBook.Sheets(4).cells(1, 21) = "Método de pago"
        xlWorkBook.Sheets(4).cells(1, 22) = "Moneda"
        xlWorkBook.Sheets(4).cells(1, 23) = "Tipo de Cambio"
        ' Sheets(5) is PAGO, where type P receipts get the general amount columns in the common
        ' layout.
        xlWorkBook.Sheets(5).cells(1, 1) = "UUID"
        xlWorkBook.Sheets(5).cells(1, 2) = "FOLIO"
        xlWorkBook.Sheets(5).cells(1, 3) = "FECHA"
        xlWorkBook.Sheets(5).cells(1, 4) = "TIPO CFDI"
        xlWorkBook.Sheets(5).cells(1, 5) = "ESTADO"
        xlWorkBook.Sheets(5).cells(1, 6) = "RFC EMISOR"
        xlWorkBook.Sheets(5).cells(1, 7) = "NOMBRE EMISOR"
        xlWorkBook.Sheets(5).cells(1, 8) = "Lugar Expedicion"
        xlWorkBook.Sheets(5).cells(1, 9) = "RFC RECEPTOR"
        xlWorkBook.Sheets(5).cells(1, 10) = "NOMBRE RECEPTOR"
        xlWorkBook.Sheets(5).cells(1, 11) = "DESCRIPCION"
        xlWorkBook.Sheets(5).cells(1, 12) = "SUBTOTAL"
        xlWorkBook.Sheets(5).cells(1, 13) = "DESCUENTO"
        xlWorkBook.Sheets(5).cells(1, 14) = "IVA"
        xlWorkBook.Sheets(5).cells(1, 15) = "IEPS"
        xlWorkBook.Sheets(5).cells(1, 16) = "IVA RETENIDO"
        xlWorkBook.Sheets(5).cells(1, 17) = "ISR RETENIDO"
        xlWorkBook.Sheets(5).cells(1, 18) = "ISH/IMPLOC"
        xlWorkBook.Sheets(5).cells(1, 19) = "TOTAL"
        xlWorkBook.Sheets(5).cells(1, 20) = "FormaDePago"
        xlWorkBook.Sheets(5).cells(1, 21) = "Método de pago"
        xlWorkBook.Sheets(5).cells(1, 22) = "Moneda"
        xlWorkBook.Sheets(5).cells(1, 23) = "Tipo de Cambio"
        ' Sheets(6), COMPLEMENTO DE PAGO, shares columns A-K with the other sheets. It uses L-U
        ' for the payment detail values, which the type P block writes in this same order. It has
        ' 21 header columns, although its formatting below still spans A-W.
        xlWorkBook.Sheets(6).cells(1, 1) = "UUID"
        xlWorkBook.Sheets(6).cells(1, 2) = "FOLIO"
        xlWorkBook.Sheets(6).cells(1, 3) = "FECHA"
        xlWorkBook.Sheets(6).cells(1, 4) = "TIPO CFDI"
        xlWorkBook.Sheets(6).cells(1, 5) = "ESTADO"
        xlWorkBook.Sheets(6).cells(1, 6) = "RFC EMISOR"
        xlWorkBook.Sheets(6).cells(1, 7) = "NOMBRE EMISOR"
        xlWorkBook.Sheets(6).cells(1, 8) = "Lugar Expedicion"
        xlWorkBook.Sheets(6).cells(1, 9) = "RFC RECEPTOR"
        xlWorkBook.Sheets(6).cells(1, 10) = "NOMBRE RECEPTOR"
        xlWorkBook.Sheets(6).cells(1, 11) = "DESCRIPCION"
        xlWorkBook.Sheets(6).cells(1, 12) = "Monto"
        xlWorkBook.Sheets(6).cells(1, 13) = "ImpSaldoAnt"
        xlWorkBook.Sheets(6).cells(1, 14) = "ImpPagado"
        xlWorkBook.Sheets(6).cells(1, 15) = "ImpSaldoInsoluto"
        xlWorkBook.Sheets(6).cells(1, 16) = "NumParcialidad"
        xlWorkBook.Sheets(6).cells(1, 17) = "FechaPago"
        xlWorkBook.Sheets(6).cells(1, 18) = "FormaDePagoP"
        xlWorkBook.Sheets(6).cells(1, 19) = "MetodoDePagoDR"
        xlWorkBook.Sheets(6).cells(1, 20) = "MonedaDR"
        xlWorkBook.Sheets(6).cells(1, 21) = "IdDocumento"
        ' Sheets(7), NOMINAS, keeps A-K as usual. It puts the payroll totals in L-R, the invoice
        ' total in S, and the period dates and day count in T-W, matching the writes in the type N
        ' block.
        xlWorkBook.Sheets(7).cells(1, 1) = "UUID"
        xlWorkBook.Sheets(7).cells(1, 2) = "FOLIO"
        xlWorkBook.Sheets(7).cells(1, 3) = "FECHA"
        xlWorkBook.Sheets(7).cells(1, 4) = "TIPO CFDI"
        xlWorkBook.Sheets(7).cells(1, 5) = "ESTADO"
        xlWorkBook.Sheets(7).cells(1, 6) = "RFC EMISOR"
        xlWorkBook.Sheets(7).cells(1, 7) = "NOMBRE EMISOR"
        xlWorkBook.Sheets(7).cells(1, 8) = "Lugar Expedicion"
        xlWorkBook.Sheets(7).cells(1, 9) = "RFC RECEPTOR"
        xlWorkBook.Sheets(7).cells(1, 10) = "NOMBRE RECEPTOR"
        xlWorkBook.Sheets(7).cells(1, 11) = "DESCRIPCION"
        xlWorkBook.Sheets(7).cells(1, 12) = "TotalPercepciones"
        xlWorkBook.Sheets(7).cells(1, 13) = "TotalOtrosPagos"
        xlWorkBook.Sheets(7).cells(1, 14) = "TotalDeducciones"
        xlWorkBook.Sheets(7).cells(1, 15) = "TotalExento"
        xlWorkBook.Sheets(7).cells(1, 16) = "TotalGravado"
        xlWorkBook.Sheets(7).cells(1, 17) = "TotalImpuestosRetenidos"
        xlWorkBook.Sheets(7).cells(1, 18) = "TotalOtrasDeducciones"
        xlWorkBook.Sheets(7).cells(1, 19) = "TOTAL"
        xlWorkBook.Sheets(7).cells(1, 20) = "FechaInicialPago"
        xlWorkBook.Sheets(7).cells(1, 21) = "FechaFinalPago"
        xlWorkBook.Sheets(7).cells(1, 22) = "FechaPago"
        xlWorkBook.Sheets(7).cells(1, 23) = "NumDiasPagados"


        ' Sheets(8), Combustible, has 24 columns. A-K are filled once per fuel invoice at its
        ' TimbreFiscalDigital, and L-X once per fuel tax line. Column 21 holds the concept Importe
        ' and column 24 the tax Importe, so both headers read "Importe".
        xlWorkBook.Sheets(8).cells(1, 1) = "UUID"
        xlWorkBook.Sheets(8).cells(1, 2) = "FOLIO"
        xlWorkBook.Sheets(8).cells(1, 3) = "FECHA"
        xlWorkBook.Sheets(8).cells(1, 4) = "TIPO CFDI"
        xlWorkBook.Sheets(8).cells(1, 5) = "ESTADO"
        xlWorkBook.Sheets(8).cells(1, 6) = "RFC EMISOR"
        xlWorkBook.Sheets(8).cells(1, 7) = "NOMBRE EMISOR"
        xlWorkBook.Sheets(8).cells(1, 8) = "Lugar Expedicion"
        xlWorkBook.Sheets(8).cells(1, 9) = "RFC RECEPTOR"
        xlWorkBook.Sheets(8).cells(1, 10) = "NOMBRE RECEPTOR"
        xlWorkBook.Sheets(8).cells(1, 11) = "DESCRIPCION"
        xlWorkBook.Sheets(8).cells(1, 12) = "Identificador"
        xlWorkBook.Sheets(8).cells(1, 13) = "Fecha"
        xlWorkBook.Sheets(8).cells(1, 14) = "CRfc"
        xlWorkBook.Sheets(8).cells(1, 15) = "ClaveEstacion"
        xlWorkBook.Sheets(8).cells(1, 16) = "Cantidad"
        xlWorkBook.Sheets(8).cells(1, 17) = "TipoCombustible"
        xlWorkBook.Sheets(8).cells(1, 18) = "FolioOperacion"
        xlWorkBook.Sheets(8).cells(1, 19) = "NombreCombustible"
        xlWorkBook.Sheets(8).cells(1, 20) = "ValorUnitario"
        xlWorkBook.Sheets(8).cells(1, 21) = "Importe"
        xlWorkBook.Sheets(8).cells(1, 22) = "Impuesto"
        xlWorkBook.Sheets(8).cells(1, 23) = "TasaOCuota"
        xlWorkBook.Sheets(8).cells(1, 24) = "Importe"


        ' The CSV path joins RFCCONT straight to "Hoja de Datos.CSV" with no space, while the
        ' workbook name puts a space after RFCCONT. The Process.Start at the end rebuilds this
        ' exact string, so both places must change together. RFCCONT is set outside this Sub.
        Dim textalmacen As System.IO.StreamWriter
        ' The file is opened in append mode, so running again on the same folder adds another
        ' header block and another set of rows instead of replacing the file.
        textalmacen = My.Computer.FileSystem.OpenTextFileWriter(myStream & "\" & RFCCONT & "Hoja de Datos.CSV", True)
        ' The first line written is a banner carrying the folder path, not the column header.
        ' Anything that reads the CSV must skip it before the header line.
        textalmacen.WriteLine("soporte@correo.example Sus Archivos XML se guardaron en " & myStream)
        ' This header has no DESCUENTO column, and its eighth column is the branch address alone.
        ' The rows below follow this layout, so CSV columns differ from the sheet columns at
        ' column 8 and from column 13 on.
        textalmacen.WriteLine("UUID,FOLIO,FECHA,TIPO CFDI,ESTADO,RFC EMISOR,NOMBRE EMISOR,SUCURSAL,RFC RECEPTOR,NOMBRE RECEPTOR,DESCRIPCION,SUBTOTAL,IVA,IEPS,IVA RETENIDO,ISR RETENIDO,ISH/IMPLOC,TOTAL,FormaDePago,Método de pago,Moneda,Tipo de Cambio")

        ' The counters restart on every call because each call builds a new workbook. The CSV is
        ' appended to, so it has no matching restart.
        fila1 = 1
        fila2 = 1
        fila3 = 1
        fila4 = 1
        fila5 = 1
        fila6 = 1
        fila7 = 1
        ' fila9 and fila10 start equal, so the first fuel invoice's header row and its first fuel
        ' detail row share row 4.
        fila9 = 1
        fila10 = 1
        ' Cleared before the loop as well as at the top of each file, so the flag never enters a
        ' run already set.
        COMBUSTIBLE = False
        ProgressBar1.Visible = True
        ProgressBar1.Minimum = 0
        ' The scale is a fixed 500, not the number of .xml files found. Value is set to the
        ' running file count after each file, so 250 files leave the bar half full.
        ProgressBar1.Maximum = 500
        ProgressBar1.Value = 1
        ' Only the top level of the folder is searched; subfolders are ignored.
        For Each foundfile In My.Computer.FileSystem.GetFiles(
myStream, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.xml")

            ' Reset for each file so a CANCELADO result cannot carry over to the next file.
            ESTADO = "VIGENTE"

            ' A file counts as cancelled when a sibling exists with ".xml" replaced by
            ' "cancelacion.pdf": "A123.xml" is checked as "A123cancelacion.pdf".
            If My.Computer.FileSystem.FileExists(Replace(foundfile, ".xml", "cancelacion.pdf")) = True Then
                ' The sibling test runs before parsing, so ESTADO is final before any row for this
                ' file is written.
                ESTADO = "CANCELADO"
            End If

            Dim xmlreader As XmlTextReader = Nothing

            xmlreader = New XmlTextReader(foundfile)
            ' Whitespace nodes are dropped, so the loop sees only markup nodes.
            xmlreader.WhitespaceHandling = WhitespaceHandling.None
            ' Only these values are cleared per file. Payment fields, payroll dates,
            ' NumDiasPagados, TotalExento and the fuel C* fields keep the previous file's values
            ' until this file's elements overwrite them.
            descripcion2 = ""
            ' contador is the next CUERPO slot for this file's concepts, so each file's concept
            ' lines begin again at index 0.
            contador = 0

            ' importeiva and importeIEPS are added to, not assigned, inside the Traslado block.
            ' Zeroing them here keeps one file's tax from adding onto the next. The retention and
            ' ISH values are zeroed so a file without those elements shows 0.
            importeiva = 0
            importeIEPS = 0
            importeivaretenido = 0
            importeisrretenido = 0
            ISH = 0
            ' Each of these is set only inside a Nomina or Deducciones block, or for TotalGravado
            ' a Percepciones block. Zeroing them here makes a file that lacks the matching element
            ' show 0 instead of the previous file's figure.
            TotalOtrasDeducciones = 0
            TotalImpuestosRetenidos = 0
            TotalGravado = 0
            TotalDeducciones = 0
            TotalPercepciones = 0
            TotalOtrosPagos = 0
            ' The flag gates the Combustible header row written at TimbreFiscalDigital. Resetting
            ' it per file keeps a non-fuel invoice that follows a fuel one off Sheets(8).
            COMBUSTIBLE = False

            ' Values are taken as elements arrive in document order, and a later element
            ' overwrites what an earlier one set.
            While xmlreader.Read()

                ' Only Element nodes do any work. Every value this Sub collects is an attribute,
                ' so text, comments and end tags pass through the empty cases below.
                Select Case xmlreader.NodeType
                    ' Element names are compared as literal prefixed strings such as
                    ' "cfdi:Comprobante" or "pago20:Pago", not by namespace URI. A file that binds
                    ' the same namespaces to other prefixes therefore matches none of these
                    ' blocks.
                    Case XmlNodeType.Element

                        ' Once any attribute is selected, xmlreader.Name returns that attribute's
                        ' name instead of the element's. The later If tests in the same pass then
                        ' see an attribute name and stay false. Each element is therefore handled
                        ' by at most one block, and every block must test the element name before
                        ' it moves to any attribute.
                        If xmlreader.Name = "cfdi:Comprobante" Then

                            ' This unguarded call and the guarded call on the next line move to
                            ' the same attribute. Only the second call's True or False decides the
                            ' branch. The same doubled pattern repeats for most attributes below.
                            xmlreader.MoveToAttribute("LugarExpedicion")
                            If xmlreader.MoveToAttribute("LugarExpedicion") = False Then
                                ' With LugarExpedicion empty, column 8 shows only the ExpedidoEn
                                ' address, since the two are joined in that column.
                                LugarExpedicion = ""
                            Else
                                LugarExpedicion = xmlreader.Value
                            End If
                            ' Each attribute is read under its lowercase and its capitalized name,
                            ' capitalized second, so the capitalized one wins when both exist.
                            ' When the name is missing, MoveToAttribute returns False and the
                            ' reader stays where it was, so an unguarded Value repeats the
                            ' attribute the reader is on. If "Fecha" is absent, xmlfecha keeps the
                            ' "fecha" value. If neither spelling exists, Value comes from the
                            ' attribute read before, so keep each pair together and in this order.
                            xmlreader.MoveToAttribute("fecha")
                            ' xmlfecha is written as read into column 3 of every sheet and into
                            ' the CSV. No date parsing happens in this code.
                            xmlfecha = xmlreader.Value
                            xmlreader.MoveToAttribute("Fecha")
                            xmlfecha = xmlreader.Value
                            xmlreader.MoveToAttribute("subTotal")
                            ' SUBtotal stays the XML text until it is negated for type E. For
                            ' other types the text goes to the cell as is.
                            SUBtotal = xmlreader.Value
                            xmlreader.MoveToAttribute("SubTotal")
                            SUBtotal = xmlreader.Value
                            xmlreader.MoveToAttribute("descuento")
                            ' A missing discount becomes "0", so the discount column and the * -1
                            ' below get a number.
                            If xmlreader.MoveToAttribute("descuento") = False Then
                                descuento = "0"
                            Else
                                descuento = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("Descuento")
                            ' The capitalized attribute overrides the lowercase one when present.
                            If xmlreader.MoveToAttribute("Descuento") = False Then
                                descuento = descuento
                            Else
                                descuento = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("total")
                            total = xmlreader.Value
                            xmlreader.MoveToAttribute("Total")
                            total = xmlreader.Value
                            xmlreader.MoveToAttribute("tipoDeComprobante")
                            tipoDeComprobante = xmlreader.Value
                            xmlreader.MoveToAttribute("TipoDeComprobante")
                            tipoDeComprobante = xmlreader.Value
                            xmlreader.MoveToAttribute("serie")
                            If xmlreader.MoveToAttribute("serie") = False Then
                                ' With no serie, the FOLIO column holds serie & " " & folio, which
                                ' is " 125" for folio "125", with a leading space. With neither
                                ' serie nor folio, the column holds a single space.
                                serie = ""
                            Else
                                serie = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("Serie")
                            If xmlreader.MoveToAttribute("Serie") = False Then
                                serie = serie
                            Else
                                serie = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("folio")
                            If xmlreader.MoveToAttribute("folio") = False Then
                                ' folio ends as "" when both spellings are missing. That differs
                                ' from total or tipoDeComprobante, which have no guard.
                                folio = ""
                            Else
                                folio = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("Folio")
                            If xmlreader.MoveToAttribute("Folio") = False Then
                                folio = folio
                            Else
                                folio = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("sello")
                            If xmlreader.MoveToAttribute("sello") = False Then
                                sello = ""
                            Else
                                sello = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("Sello")
                            If xmlreader.MoveToAttribute("Sello") = False Then
                                sello = sello
                            Else
                                sello = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("noCertificado")
                            If xmlreader.MoveToAttribute("noCertificado") = False Then
                                noCertificado = ""
                            Else
                                noCertificado = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("NoCertificado")
                            If xmlreader.MoveToAttribute("NoCertificado") = False Then
                                noCertificado = noCertificado
                            Else
                                noCertificado = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("certificado")
                            certificado = xmlreader.Value
                            xmlreader.MoveToAttribute("Certificado")
                            certificado = xmlreader.Value
                            xmlreader.MoveToAttribute("Moneda")
                            If xmlreader.MoveToAttribute("Moneda") = False Then
                                ' Only the capitalized Moneda is read. A file without it gets ""
                                ' in the currency column unless a later pago20:Pago supplies
                                ' MonedaP.
                                moneda = ""
                            Else
                                moneda = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("TipoCambio")
                            If xmlreader.MoveToAttribute("TipoCambio") = False Then
                                ' Likewise only TipoCambio is read. A later pago20:Pago with
                                ' TipoCambioP replaces it.
                                tipocambio = ""
                            Else
                                tipocambio = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("condicionesDePago")
                            If xmlreader.MoveToAttribute("condicionesDePago") = False Then
                                conpago = ""
                            Else
                                conpago = xmlreader.Value
                            End If

                            xmlreader.MoveToAttribute("formaDePago")
                            If xmlreader.MoveToAttribute("formaDePago") = False Then
                                forpago = ""
                            Else
                                forpago = xmlreader.Value
                            End If

                            xmlreader.MoveToAttribute("FormaPago")
                            If xmlreader.MoveToAttribute("FormaPago") = False Then
                                forpago = forpago
                            Else
                                ' The second name is FormaPago, not FormaDePago, so this pair
                                ' covers two different attribute names rather than two cases of
                                ' one. FormaPago wins when both exist.
                                forpago = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("metodoDePago")
                            If xmlreader.MoveToAttribute("metodoDePago") = False Then
                                metpago = ""
                            Else
                                metpago = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("MetodoPago")
                            If xmlreader.MoveToAttribute("MetodoPago") = False Then
                                metpago = metpago
                            Else
                                ' The same holds for metodoDePago and MetodoPago. The routing
                                ' after the loop compares metpago with exactly "PUE" and "PPD".
                                ' Any other text, or "", keeps the file off the PUE, PUE Y PAGO
                                ' and PPD sheets unless it is type P, which reaches PUE Y PAGO
                                ' anyway.
                                metpago = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("NumCtaPago")
                            If xmlreader.MoveToAttribute("NumCtaPago") = False Then
                                numcta = ""
                            Else
                                numcta = xmlreader.Value
                            End If
                        End If
                        ' cfdi:ExpedidoEn is read as a separate element after this one. The
                        ' sucursal reset here therefore happens before any address is built for
                        ' the same file, provided Emisor comes first in the document.
                        If xmlreader.Name = "cfdi:Emisor" Then

                            xmlreader.MoveToAttribute("rfc")
                            rfcemisor = xmlreader.Value
                            xmlreader.MoveToAttribute("Rfc")
                            rfcemisor = xmlreader.Value
                            ' The reader returns to the element before the name reads. When
                            ' neither nombre nor Nombre exists, it sits on the element, whose
                            ' Value is empty, so nombreemisor becomes "" rather than a copy of the
                            ' RFC.
                            xmlreader.MoveToElement()
                            xmlreader.MoveToAttribute("nombre")
                            ' Commas become spaces so a name cannot split a CSV row into extra
                            ' columns.
                            nombreemisor = Replace(xmlreader.Value, ",", " ")
                            xmlreader.MoveToAttribute("Nombre")
                            nombreemisor = Replace(xmlreader.Value, ",", " ")
                            ' Cleared at every Emisor so a file without cfdi:ExpedidoEn does not
                            ' show the previous file's branch address.
                            sucursal = ""

                        End If

                        ' The address is the six parts joined by single spaces, and a missing part
                        ' contributes "", leaving a double space. Example: calle "Av Uno",
                        ' noExterior "5", no colonia, municipio "Centro" gives "Av Uno 5  Centro",
                        ' followed by the estado and codigoPostal parts.
                        If xmlreader.Name = "cfdi:ExpedidoEn" Then
                            xmlreader.MoveToAttribute("calle")
                            ' Carriage returns and line feeds are stripped and commas turned into
                            ' spaces, so the branch address stays one field on one CSV line.
                            sucursal = Replace(xmlreader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                            ' Each MoveToElement resets the reader, so a missing next part reads
                            ' the element's empty Value instead of repeating the part before it.
                            xmlreader.MoveToElement()
                            xmlreader.MoveToAttribute("noExterior")
                            sucursal = sucursal & " " & Replace(xmlreader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                            xmlreader.MoveToElement()
                            xmlreader.MoveToAttribute("colonia")
                            sucursal = sucursal & " " & Replace(xmlreader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                            xmlreader.MoveToElement()
                            xmlreader.MoveToAttribute("municipio")
                            sucursal = sucursal & " " & Replace(xmlreader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                            xmlreader.MoveToElement()
                            xmlreader.MoveToAttribute("estado")
                            sucursal = sucursal & " " & Replace(xmlreader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                            xmlreader.MoveToElement()
                            xmlreader.MoveToAttribute("codigoPostal")
                            ' The block ends with the reader on codigoPostal or, if that is
                            ' missing, on the element. Either way, the later name tests in this
                            ' pass find no match.
                            sucursal = sucursal & " " & Replace(xmlreader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                        End If

                        ' Follows the Emisor pattern, including the return to the element between
                        ' the RFC reads and the name reads.
                        If xmlreader.Name = "cfdi:Receptor" Then
                            xmlreader.MoveToAttribute("rfc")
                            rfcreceptor = xmlreader.Value
                            xmlreader.MoveToAttribute("Rfc")
                            rfcreceptor = xmlreader.Value
                            xmlreader.MoveToElement()
                            xmlreader.MoveToAttribute("nombre")
                            nombrereceptor = Replace(xmlreader.Value, ",", " ")
                            xmlreader.MoveToAttribute("Nombre")
                            nombrereceptor = Replace(xmlreader.Value, ",", " ")
                        End If

                        ' A Concepto yields two things. One is a fixed-width line stored in
                        ' CUERPO, built in descripcion and cleared afterwards. The other is the
                        ' description text appended to descripcion2, which accumulates across all
                        ' concepts of the file and fills column 11 and the CSV description field.
                        If xmlreader.Name = "cfdi:Concepto" Then

                            xmlreader.MoveToAttribute("cantidad")
                            ' If neither cantidad nor Cantidad exists, the reader is still on the
                            ' element, because no earlier block moved it in this pass. The
                            ' quantity part is then empty.
                            xmlreader.MoveToAttribute("Cantidad")

                            ' The concept text starts with the quantity, so the fixed-width line
                            ' reads quantity, description, unit value, amount.
                            descripcion = descripcion & " " & Replace(xmlreader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                            ' Two concepts described "Gasolina" and "Lavado" leave descripcion2 as
                            ' " Gasolina Lavado". Each description is appended after a space, with
                            ' line breaks removed and commas turned into spaces.
                            xmlreader.MoveToAttribute("descripcion")
                            If xmlreader.MoveToAttribute("descripcion") = False Then
                                descripcion = descripcion
                                descripcion2 = descripcion2
                            Else
                                descripcion = descripcion & " " & Replace(xmlreader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                                descripcion2 = descripcion2 & " " & Replace(xmlreader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                            End If
                            ' A capitalized Descripcion goes into both, as the lowercase one does.
                            xmlreader.MoveToAttribute("Descripcion")
                            If xmlreader.MoveToAttribute("Descripcion") = False Then
                                descripcion = descripcion
                                descripcion2 = descripcion2
                            Else
                                descripcion = descripcion & " " & Replace(xmlreader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                                descripcion2 = descripcion2 & " " & Replace(xmlreader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                            End If
                            xmlreader.MoveToAttribute("valorUnitario")
                            ' ValorUnitario wins over valorUnitario when both exist, as with the
                            ' other pairs.
                            xmlreader.MoveToAttribute("ValorUnitario")

                            ' Each concept becomes one fixed-width line of 93 characters: quantity
                            ' and description padded or cut to 69, the unit value right-aligned in
                            ' 11, the amount right-aligned in 13. Example: " 2 Servicio" padded to
                            ' 69, then "    1500.00", then "      3000.00".
                            descripcion = Microsoft.VisualBasic.Left(descripcion & StrDup(69, " "), 69) &
                                Microsoft.VisualBasic.Right(StrDup(11, " ") & Replace(xmlreader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " "), 11)


                            xmlreader.MoveToAttribute("importe")
                            xmlreader.MoveToAttribute("Importe")
                            ' Right keeps the last 13 characters, so an amount longer than the
                            ' field loses its leading characters: a 15-character amount text shows
                            ' only its last 13. The same cut applies to the 11-character unit
                            ' value.
                            descripcion = descripcion & Microsoft.VisualBasic.Right(StrDup(13, " ") & Replace(xmlreader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " "), 13)

                            ' CUERPO takes one line per concept with the index capped at 30.
                            ' CUERPO must therefore have an index 30, and every concept after the
                            ' 31st overwrites slot 30.
                            If contador > 30 Then
                                contador = 30
                            End If
                            CUERPO(contador) = descripcion
                            contador = contador + 1
                            ' Cleared after storing so the next concept's line starts from its own
                            ' quantity. Without the clear, the next line would begin with this
                            ' concept's 93 characters, and the cut to 69 would keep only this
                            ' concept's text.
                            descripcion = ""

                        End If

                        ' Retention amounts are assigned, not summed, and there is no depth test.
                        ' Concept-level and invoice-level Retencion elements both pass here, and
                        ' the last one read for each tax sets the value.
                        If xmlreader.Name = "cfdi:Retencion" Then

                            ' Retentions are read once for lowercase impuesto/importe and again
                            ' below for capitalized Impuesto/Importe, so either spelling can set
                            ' the amount.
                            xmlreader.MoveToAttribute("impuesto")

                            If xmlreader.MoveToAttribute("impuesto") = True Then

                                impuesto = xmlreader.Value

                                ' "IVA" and "002" are treated alike here, as are "ISR" and "001"
                                ' below.
                                If impuesto = "IVA" Or impuesto = "002" Then
                                    xmlreader.MoveToAttribute("importe")
                                    importeivaretenido = xmlreader.Value
                                End If

                                If impuesto = "ISR" Or impuesto = "001" Then
                                    xmlreader.MoveToAttribute("importe")
                                    importeisrretenido = xmlreader.Value
                                End If

                            End If
                            ' The capitalized pass runs even after a lowercase match. When both
                            ' spellings exist, the capitalized Importe is assigned last and wins.
                            xmlreader.MoveToAttribute("Impuesto")

                            If xmlreader.MoveToAttribute("Impuesto") = True Then

                                impuesto = xmlreader.Value

                                If impuesto = "IVA" Or impuesto = "002" Then
                                    xmlreader.MoveToAttribute("Importe")
                                    importeivaretenido = xmlreader.Value
                                End If

                                If impuesto = "ISR" Or impuesto = "001" Then
                                    xmlreader.MoveToAttribute("Importe")
                                    importeisrretenido = xmlreader.Value
                                End If
                            End If

                        End If

                        ' Only a local tax named IMPUESTO SOBRE HOSPEDAJE, ISH or I.S.H is
                        ' captured; any other local transferred tax is ignored. With several
                        ' matching elements, the last one wins.
                        If xmlreader.Name = "implocal:TrasladosLocales" Then
                            ' A TrasladosLocales without ImpLocTrasladado leaves the reader on the
                            ' element. Its empty Value matches none of the names below, so ISH
                            ' keeps its value.
                            xmlreader.MoveToAttribute("ImpLocTrasladado")
                            ITL = xmlreader.Value
                            ' Each comparison is exact: "I.S.H." with a final dot does not match
                            ' "I.S.H", and neither does any other wording of the tax name.
                            If ITL = "IMPUESTO SOBRE HOSPEDAJE" Then
                                xmlreader.MoveToAttribute("Importe")
                                ISH = xmlreader.Value
                            End If
                            If ITL = "ISH" Then
                                xmlreader.MoveToAttribute("Importe")
                                ISH = xmlreader.Value
                            End If
                            If ITL = "I.S.H" Then
                                xmlreader.MoveToAttribute("Importe")
                                ISH = xmlreader.Value
                            End If

                        End If

                        ' Depth 3 is Comprobante/Impuestos/Traslados/Traslado, the invoice-level
                        ' tax summary. Per-concept Traslado elements sit deeper, under
                        ' Conceptos/Concepto/Impuestos/Traslados, so this test keeps their amounts
                        ' from being added on top of the summary. The test runs before any
                        ' MoveToAttribute, while Depth still refers to the element.
                        If xmlreader.Name = "cfdi:Traslado" And xmlreader.Depth = 3 Then
                            xmlreader.MoveToAttribute("impuesto")
                            impuesto = xmlreader.Value
                            If impuesto = "IVA" Or impuesto = "002" Then
                                xmlreader.MoveToAttribute("importe")
                                ' The amounts are summed, not assigned, because the summary can
                                ' hold one Traslado per rate: IVA lines of 16.00 and 8.00 give
                                ' importeiva = 24. Value is a string and + converts it implicitly.
                                ' When only lowercase attributes exist, the capitalized reads
                                ' below fail and impuesto picks up the "importe" value. That is a
                                ' number and matches no tax name, so nothing is added twice.
                                importeiva = importeiva + xmlreader.Value
                            End If
                            If impuesto = "IEPS" Or impuesto = "003" Then
                                xmlreader.MoveToAttribute("importe")
                                importeIEPS = importeIEPS + xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("Impuesto")
                            impuesto = xmlreader.Value
                            ' An exempt line has no Importe, and the reader would stay on Impuesto.
                            If impuesto = "IVA" Or impuesto = "002" Then
                                xmlreader.MoveToAttribute("Importe")
                                If xmlreader.MoveToAttribute("Importe") = True Then
                                    importeiva = importeiva + xmlreader.Value
                                End If
                            End If
                            If impuesto = "IEPS" Or impuesto = "003" Then
                                xmlreader.MoveToAttribute("Importe")
                                If xmlreader.MoveToAttribute("Importe") = True Then
                                    importeIEPS = importeIEPS + xmlreader.Value
                                End If
                            End If
                        End If

                        ' The pago10 blocks fill the same payment variables as the pago20 blocks.
                        ' Unlike pago20:Pago, this block leaves moneda, forpago and tipocambio
                        ' alone, so a pago10 receipt's general columns keep the Comprobante
                        ' values.
                        If xmlreader.Name = "pago10:Pago" Then

                            xmlreader.MoveToAttribute("Monto")
                            If xmlreader.MoveToAttribute("Monto") = True Then
                                Monto = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("MonedaP")
                            If xmlreader.MoveToAttribute("MonedaP") = True Then
                                MonedaP = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("FormaDePagoP")
                            If xmlreader.MoveToAttribute("FormaDePagoP") = True Then
                                FormaDePagoP = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("FechaPago")
                            If xmlreader.MoveToAttribute("FechaPago") = True Then
                                FechaPago = xmlreader.Value
                            End If
                        End If
                        ' With several related documents, only the last one read is kept; earlier
                        ' ones leave no trace on the sheet.
                        If xmlreader.Name = "pago10:DoctoRelacionado" Then

                            ' Reads the same attributes into the same variables as the
                            ' pago20:DoctoRelacionado block further down; the two differ only in
                            ' the prefix they match.
                            xmlreader.MoveToAttribute("ImpSaldoInsoluto")
                            If xmlreader.MoveToAttribute("ImpSaldoInsoluto") = True Then
                                ImpSaldoInsoluto = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("ImpPagado")
                            If xmlreader.MoveToAttribute("ImpPagado") = True Then
                                ImpPagado = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("ImpSaldoAnt")
                            If xmlreader.MoveToAttribute("ImpSaldoAnt") = True Then
                                ImpSaldoAnt = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("NumParcialidad")
                            If xmlreader.MoveToAttribute("NumParcialidad") = True Then
                                NumParcialidad = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("MetodoDePagoDR")
                            If xmlreader.MoveToAttribute("MetodoDePagoDR") = True Then
                                MetodoDePagoDR = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("MonedaDR")
                            If xmlreader.MoveToAttribute("MonedaDR") = True Then
                                MonedaDR = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("IdDocumento")
                            If xmlreader.MoveToAttribute("IdDocumento") = True Then
                                IdDocumento = xmlreader.Value
                            End If
                        End If

                        ' Totales comes after the Comprobante element, so these values replace the
                        ' SubTotal, Total and tax figures read there. The receipt's sheet columns
                        ' then show the payment totals.
                        If xmlreader.Name = "pago20:Totales" Then


                            ' Only the IVA 16 base and tax attributes are read. When a Totales
                            ' element lacks them, SUBtotal and importeiva keep the values set by
                            ' the Comprobante and Traslado blocks.
                            xmlreader.MoveToAttribute("TotalRetencionesIVA")
                            If xmlreader.MoveToAttribute("TotalRetencionesIVA") = True Then
                                importeivaretenido = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("TotalRetencionesISR")
                            If xmlreader.MoveToAttribute("TotalRetencionesISR") = True Then
                                importeisrretenido = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("TotalTrasladosBaseIVA16")
                            If xmlreader.MoveToAttribute("TotalTrasladosBaseIVA16") = True Then
                                SUBtotal = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("TotalTrasladosImpuestoIVA16")
                            If xmlreader.MoveToAttribute("TotalTrasladosImpuestoIVA16") = True Then
                                importeiva = xmlreader.Value
                            End If

                            xmlreader.MoveToAttribute("MontoTotalPagos")
                            If xmlreader.MoveToAttribute("MontoTotalPagos") = True Then
                                ' MontoTotalPagos replaces total, so it fills the TOTAL column of
                                ' every sheet the receipt reaches.
                                total = xmlreader.Value
                            End If
                        End If
                        ' MonedaP, FormaDePagoP and TipoCambioP also overwrite moneda, forpago and
                        ' tipocambio, so the general currency, payment form and exchange-rate
                        ' columns show the payment's values. With several Pago elements, only the
                        ' last one read is kept.
                        If xmlreader.Name = "pago20:Pago" Then

                            xmlreader.MoveToAttribute("Monto")
                            If xmlreader.MoveToAttribute("Monto") = True Then
                                Monto = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("MonedaP")
                            If xmlreader.MoveToAttribute("MonedaP") = True Then
                                MonedaP = xmlreader.Value
                                moneda = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("FormaDePagoP")
                            If xmlreader.MoveToAttribute("FormaDePagoP") = True Then
                                FormaDePagoP = xmlreader.Value
                                forpago = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("FechaPago")
                            If xmlreader.MoveToAttribute("FechaPago") = True Then
                                FechaPago = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("TipoCambioP")
                            If xmlreader.MoveToAttribute("TipoCambioP") = True Then
                                tipocambio = xmlreader.Value
                            End If
                        End If
                        If xmlreader.Name = "pago20:DoctoRelacionado" Then

                            xmlreader.MoveToAttribute("ImpSaldoInsoluto")
                            If xmlreader.MoveToAttribute("ImpSaldoInsoluto") = True Then
                                ImpSaldoInsoluto = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("ImpPagado")
                            If xmlreader.MoveToAttribute("ImpPagado") = True Then
                                ImpPagado = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("ImpSaldoAnt")
                            If xmlreader.MoveToAttribute("ImpSaldoAnt") = True Then
                                ImpSaldoAnt = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("NumParcialidad")
                            If xmlreader.MoveToAttribute("NumParcialidad") = True Then
                                NumParcialidad = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("MetodoDePagoDR")
                            If xmlreader.MoveToAttribute("MetodoDePagoDR") = True Then
                                MetodoDePagoDR = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("MonedaDR")
                            If xmlreader.MoveToAttribute("MonedaDR") = True Then
                                MonedaDR = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("IdDocumento")
                            If xmlreader.MoveToAttribute("IdDocumento") = True Then
                                IdDocumento = xmlreader.Value
                            End If
                        End If

                        ' Missing payroll totals are set to 0 instead of kept, so a payroll file
                        ' lacking TotalOtrosPagos does not show another file's figure.
                        If xmlreader.Name = "nomina12:Nomina" Then

                            ' The dates and NumDiasPagados have no Else branch and keep their
                            ' earlier values when absent. The three totals below fall back to 0
                            ' instead.
                            xmlreader.MoveToAttribute("FechaFinalPago")
                            If xmlreader.MoveToAttribute("FechaFinalPago") = True Then
                                FechaFinalPago = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("FechaInicialPago")
                            If xmlreader.MoveToAttribute("FechaInicialPago") = True Then
                                FechaInicialPago = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("FechaPago")
                            If xmlreader.MoveToAttribute("FechaPago") = True Then
                                ' FechaPago is shared with the payment blocks. NOMINAS column 22
                                ' and COMPLEMENTO DE PAGO column 17 both print this one variable,
                                ' so the last element that set it decides what both show.
                                FechaPago = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("NumDiasPagados")
                            If xmlreader.MoveToAttribute("NumDiasPagados") = True Then
                                NumDiasPagados = xmlreader.Value
                            End If

                            xmlreader.MoveToAttribute("TotalOtrosPagos")
                            If xmlreader.MoveToAttribute("TotalOtrosPagos") = True Then
                                TotalOtrosPagos = xmlreader.Value
                            Else
                                TotalOtrosPagos = 0
                            End If
                            xmlreader.MoveToAttribute("TotalPercepciones")
                            If xmlreader.MoveToAttribute("TotalPercepciones") = True Then
                                TotalPercepciones = xmlreader.Value
                            Else
                                TotalPercepciones = 0
                            End If
                            xmlreader.MoveToAttribute("TotalDeducciones")
                            If xmlreader.MoveToAttribute("TotalDeducciones") = True Then
                                TotalDeducciones = xmlreader.Value
                            Else
                                TotalDeducciones = 0
                            End If

                        End If

                        ' Both totals fall back to 0 when the element is present but the attribute
                        ' is not. When the element itself is absent, TotalGravado keeps its
                        ' per-file 0.
                        If xmlreader.Name = "nomina12:Percepciones" Then
                            xmlreader.MoveToAttribute("TotalExento")
                            If xmlreader.MoveToAttribute("TotalExento") = True Then
                                TotalExento = xmlreader.Value
                            Else
                                TotalExento = 0
                            End If
                            xmlreader.MoveToAttribute("TotalGravado")
                            If xmlreader.MoveToAttribute("TotalGravado") = True Then
                                TotalGravado = xmlreader.Value
                            Else
                                TotalGravado = 0
                            End If
                        End If

                        ' Same fallback to 0 as Percepciones. Both variables are also zeroed at
                        ' the start of each file.
                        If xmlreader.Name = "nomina12:Deducciones" Then

                            xmlreader.MoveToAttribute("TotalImpuestosRetenidos")
                            If xmlreader.MoveToAttribute("TotalImpuestosRetenidos") = True Then
                                TotalImpuestosRetenidos = xmlreader.Value
                            Else
                                TotalImpuestosRetenidos = 0
                            End If
                            xmlreader.MoveToAttribute("TotalOtrasDeducciones")
                            If xmlreader.MoveToAttribute("TotalOtrasDeducciones") = True Then
                                TotalOtrasDeducciones = xmlreader.Value
                            Else
                                TotalOtrasDeducciones = 0
                            End If

                        End If

                        ' Seeing any fuel element turns COMBUSTIBLE True. The values read here
                        ' wait in the C* variables until the matching ecc12:Traslado writes the
                        ' row.
                        If xmlreader.Name = "ecc12:ConceptoEstadoDeCuentaCombustible" Then
                            ' Each fuel concept overwrites the C* variables. A later
                            ' ecc12:Traslado writes them out, so each row pairs a tax line with
                            ' the most recent concept read before it.
                            COMBUSTIBLE = True
                            xmlreader.MoveToAttribute("Identificador")
                            If xmlreader.MoveToAttribute("Identificador") = True Then
                                CIdentificador = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("Fecha")
                            If xmlreader.MoveToAttribute("Fecha") = True Then
                                CFecha = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("Rfc")
                            If xmlreader.MoveToAttribute("Rfc") = True Then
                                CRfc = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("ClaveEstacion")
                            If xmlreader.MoveToAttribute("ClaveEstacion") = True Then
                                CClaveEstacion = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("Cantidad")
                            If xmlreader.MoveToAttribute("Cantidad") = True Then
                                CCantidad = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("TipoCombustible")
                            If xmlreader.MoveToAttribute("TipoCombustible") = True Then
                                CTipoCombustible = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("FolioOperacion")
                            If xmlreader.MoveToAttribute("FolioOperacion") = True Then
                                CFolioOperacion = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("NombreCombustible")
                            If xmlreader.MoveToAttribute("NombreCombustible") = True Then
                                CNombreCombustible = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("ValorUnitario")
                            If xmlreader.MoveToAttribute("ValorUnitario") = True Then
                                CValorUnitario = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("Importe")
                            If xmlreader.MoveToAttribute("Importe") = True Then
                                ' CVImporte holds the concept's Importe for column 21. CImporte,
                                ' set at the Traslado, holds the tax line's Importe for column 24.
                                CVImporte = xmlreader.Value
                            End If


                        End If
                        ' The flag is set here too, so a fuel tax line on its own is enough to
                        ' give the file a header row on Sheets(8).
                        If xmlreader.Name = "ecc12:Traslado" Then
                            COMBUSTIBLE = True
                            xmlreader.MoveToAttribute("Impuesto")
                            If xmlreader.MoveToAttribute("Impuesto") = True Then
                                CImpuesto = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("TasaOCuota")
                            If xmlreader.MoveToAttribute("TasaOCuota") = True Then
                                CTasaOCuota = xmlreader.Value
                            End If
                            ' A fuel row is written only when its ecc12:Traslado carries an
                            ' Importe; until then the concept values wait in the C* variables. A
                            ' concept with several tax lines repeats its concept columns on each
                            ' row. A concept with no Traslado Importe is never written.
                            xmlreader.MoveToAttribute("Importe")
                            If xmlreader.MoveToAttribute("Importe") = True Then
                                CImporte = xmlreader.Value
                                ' The writes below name Sheets(8) directly. Activate only changes
                                ' which sheet is active in the Excel instance.
                                xlWorkBook.Sheets(8).Activate()
                                ' Detail rows use fila9 + 3 and only columns 12-24. That leaves
                                ' A-K for the invoice header, which fills them on the invoice's
                                ' first detail row only.
                                xlWorkBook.Sheets(8).cells(fila9 + 3, 12) = CIdentificador
                                xlWorkBook.Sheets(8).cells(fila9 + 3, 13) = CFecha
                                xlWorkBook.Sheets(8).cells(fila9 + 3, 14) = CRfc
                                xlWorkBook.Sheets(8).cells(fila9 + 3, 15) = CClaveEstacion
                                xlWorkBook.Sheets(8).cells(fila9 + 3, 16) = CCantidad
                                xlWorkBook.Sheets(8).cells(fila9 + 3, 17) = CTipoCombustible
                                xlWorkBook.Sheets(8).cells(fila9 + 3, 18) = CFolioOperacion
                                xlWorkBook.Sheets(8).cells(fila9 + 3, 19) = CNombreCombustible
                                xlWorkBook.Sheets(8).cells(fila9 + 3, 20) = CValorUnitario
                                xlWorkBook.Sheets(8).cells(fila9 + 3, 21) = CVImporte
                                xlWorkBook.Sheets(8).cells(fila9 + 3, 22) = CImpuesto
                                xlWorkBook.Sheets(8).cells(fila9 + 3, 23) = CTasaOCuota
                                xlWorkBook.Sheets(8).cells(fila9 + 3, 24) = CImporte
                                ' One row per tax line: a concept with an IVA line and an IEPS
                                ' line takes two rows and advances fila9 by 2.
                                fila9 = fila9 + 1
                            End If


                        End If
                        ' uuid from this element fills column 1 on every sheet and starts every
                        ' CSV row for the file. It is read without a guard, following the same
                        ' fallback as the other unguarded reads.
                        If xmlreader.Name = "tfd:TimbreFiscalDigital" Then
                            xmlreader.MoveToAttribute("UUID")
                            uuid = xmlreader.Value

                            If COMBUSTIBLE = True Then
                                xlWorkBook.Sheets(8).Activate()

                                xlWorkBook.Sheets(8).cells(fila10 + 3, 1) = uuid
                                xlWorkBook.Sheets(8).cells(fila10 + 3, 2) = serie & " " & folio
                                xlWorkBook.Sheets(8).cells(fila10 + 3, 3) = xmlfecha
                                xlWorkBook.Sheets(8).cells(fila10 + 3, 4) = tipoDeComprobante
                                xlWorkBook.Sheets(8).cells(fila10 + 3, 5) = ESTADO
                                xlWorkBook.Sheets(8).cells(fila10 + 3, 6) = rfcemisor
                                xlWorkBook.Sheets(8).cells(fila10 + 3, 7) = nombreemisor
                                xlWorkBook.Sheets(8).cells(fila10 + 3, 8) = sucursal & LugarExpedicion
                                xlWorkBook.Sheets(8).cells(fila10 + 3, 9) = rfcreceptor
                                xlWorkBook.Sheets(8).cells(fila10 + 3, 10) = nombrereceptor
                                xlWorkBook.Sheets(8).cells(fila10 + 3, 11) = descripcion2
                                ' The invoice header goes on the row where this file's first fuel
                                ' row went (fila10). fila10 then jumps to fila9 so the next fuel
                                ' invoice's header lands on its own first fuel row. Example: a
                                ' file with three fuel tax lines fills rows 4-6, leaving fila9 =
                                ' 4; its header goes to row 4 and fila10 becomes 4. The next
                                ' header then goes to row 7, where the next file's first fuel row
                                ' lands. This needs the ecc12 rows to be read before
                                ' TimbreFiscalDigital.
                                fila10 = fila9

                            End If
                            ' The Sheets(8) writes above do not move the reader, so these reads
                            ' still address the stamp element's attributes.
                            xmlreader.MoveToAttribute("FechaTimbrado")
                            FechaTimbrado = xmlreader.Value
                            xmlreader.MoveToAttribute("selloCFD")
                            If xmlreader.MoveToAttribute("selloCFD") = False Then
                                selloCFD = ""
                            Else
                                selloCFD = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("SelloCFD")
                            If xmlreader.MoveToAttribute("SelloCFD") = False Then
                                selloCFD = selloCFD
                            Else
                                selloCFD = xmlreader.Value
                            End If
                            xmlreader.MoveToAttribute("selloSAT")
                            If xmlreader.MoveToAttribute("selloSAT") = False Then
                                selloSAT = ""
                            Else
                                selloSAT = xmlreader.Value
                            End If

                            xmlreader.MoveToAttribute("SelloSAT")
                            If xmlreader.MoveToAttribute("SelloSAT") = False Then
                                selloSAT = selloSAT
                            Else
                                selloSAT = xmlreader.Value
                            End If

                            xmlreader.MoveToAttribute("Version")
                            ' Version is taken from this stamp element. No other block reads a
                            ' Version attribute, so it holds the stamp's value, not the
                            ' Comprobante's.
                            Version = xmlreader.Value
                        End If

                    ' These cases have no body. Listing them changes nothing, since any node type
                    ' not named here also ends the Select without effect.
                    Case XmlNodeType.Text
                    Case XmlNodeType.CDATA
                    Case XmlNodeType.ProcessingInstruction
                    Case XmlNodeType.Comment
                    Case XmlNodeType.XmlDeclaration
                    Case XmlNodeType.Document
                    Case XmlNodeType.DocumentType
                    Case XmlNodeType.EntityReference
                    ' End tags need no handling because no block tracks nesting by open and close
                    ' tags. The invoice-level Traslado test uses Depth instead.
                    Case XmlNodeType.EndElement

                End Select

            End While
            ' Closed so that Rename, which Button1 runs next, can rename the file.
            xmlreader.Close()

            ' Maximum is 500 and Value follows the file count. From the 501st file on, the
            ' assignment throws, On Error Resume Next skips it and the bar stays full.
            ProgressBar1.Value = CInt(fila1)

            xlWorkBook.Sheets(1).cells(fila1 + 3, 1) = uuid
            xlWorkBook.Sheets(1).cells(fila1 + 3, 2) = serie & " " & folio
            xlWorkBook.Sheets(1).cells(fila1 + 3, 3) = xmlfecha
            xlWorkBook.Sheets(1).cells(fila1 + 3, 4) = tipoDeComprobante
            xlWorkBook.Sheets(1).cells(fila1 + 3, 5) = ESTADO
            xlWorkBook.Sheets(1).cells(fila1 + 3, 6) = rfcemisor
            xlWorkBook.Sheets(1).cells(fila1 + 3, 7) = nombreemisor
            ' sucursal and LugarExpedicion are joined with no separator. With no ExpedidoEn, the
            ' cell shows LugarExpedicion alone, because sucursal was cleared at Emisor.
            xlWorkBook.Sheets(1).cells(fila1 + 3, 8) = sucursal & LugarExpedicion
            xlWorkBook.Sheets(1).cells(fila1 + 3, 9) = rfcreceptor
            xlWorkBook.Sheets(1).cells(fila1 + 3, 10) = nombrereceptor
            xlWorkBook.Sheets(1).cells(fila1 + 3, 11) = descripcion2
            ' "E" is compared exactly. The same test repeats in each category block with amount
            ' columns, so the sign rule is the same on every sheet.
            If tipoDeComprobante = "E" Then
                ' Type E amounts are multiplied by -1 so they subtract in the SUM totals. The XML
                ' strings convert implicitly: "1160.00" becomes -1160.
                xlWorkBook.Sheets(1).cells(fila1 + 3, 12) = SUBtotal * -1
                xlWorkBook.Sheets(1).cells(fila1 + 3, 13) = descuento * -1
                xlWorkBook.Sheets(1).cells(fila1 + 3, 14) = importeiva * -1
                xlWorkBook.Sheets(1).cells(fila1 + 3, 15) = importeIEPS * -1
                xlWorkBook.Sheets(1).cells(fila1 + 3, 16) = importeivaretenido * -1
                xlWorkBook.Sheets(1).cells(fila1 + 3, 17) = importeisrretenido * -1
                xlWorkBook.Sheets(1).cells(fila1 + 3, 18) = ISH * -1
                xlWorkBook.Sheets(1).cells(fila1 + 3, 19) = total * -1
            Else
                xlWorkBook.Sheets(1).cells(fila1 + 3, 12) = SUBtotal
                xlWorkBook.Sheets(1).cells(fila1 + 3, 13) = descuento
                xlWorkBook.Sheets(1).cells(fila1 + 3, 14) = importeiva
                xlWorkBook.Sheets(1).cells(fila1 + 3, 15) = importeIEPS
                xlWorkBook.Sheets(1).cells(fila1 + 3, 16) = importeivaretenido
                xlWorkBook.Sheets(1).cells(fila1 + 3, 17) = importeisrretenido
                xlWorkBook.Sheets(1).cells(fila1 + 3, 18) = ISH
                xlWorkBook.Sheets(1).cells(fila1 + 3, 19) = total
            End If
            ' Columns 20-23 are never negated; they hold codes, the currency and the exchange
            ' rate.
            xlWorkBook.Sheets(1).cells(fila1 + 3, 20) = forpago
            xlWorkBook.Sheets(1).cells(fila1 + 3, 21) = metpago
            xlWorkBook.Sheets(1).cells(fila1 + 3, 22) = moneda
            xlWorkBook.Sheets(1).cells(fila1 + 3, 23) = tipocambio

            ' Every file gets a CSV row here, and each category block below writes it again, so
            ' one UUID can appear several times. A PUE ingreso appears three times, and a payment
            ' receipt with no MetodoPago four.
            If tipoDeComprobante = "E" Then
                ' For type E the CSV amounts get a "-" text prefix rather than arithmetic
                ' negation: SUBtotal "100.00" is written as "-100.00".
                textalmacen.WriteLine(uuid & "," & serie & " " & folio & "," & xmlfecha & "," & tipoDeComprobante & "," & ESTADO & "," & rfcemisor & "," & nombreemisor & "," & sucursal & "," & rfcreceptor & "," & nombrereceptor & "," & descripcion2 & ",-" & SUBtotal & ",-" & importeiva & ",-" & importeIEPS & ",-" & importeivaretenido & ",-" & importeisrretenido & ",-" & ISH & ",-" & total & "," & forpago & "," & metpago & "," & moneda & "," & tipocambio)
            Else
                textalmacen.WriteLine(uuid & "," & serie & " " & folio & "," & xmlfecha & "," & tipoDeComprobante & "," & ESTADO & "," & rfcemisor & "," & nombreemisor & "," & sucursal & "," & rfcreceptor & "," & nombrereceptor & "," & descripcion2 & "," & SUBtotal & "," & importeiva & "," & importeIEPS & "," & importeivaretenido & "," & importeisrretenido & "," & ISH & "," & total & "," & forpago & "," & metpago & "," & moneda & "," & tipocambio)
            End If

            ' And binds tighter than Or, so this reads as (PUE and not payroll) or any type P
            ' receipt. Type P files land on this sheet whatever their metpago.
            If metpago = "PUE" And tipoDeComprobante <> "N" Or tipoDeComprobante = "P" Then
                xlWorkBook.Sheets(2).cells(fila2 + 3, 1) = uuid
                xlWorkBook.Sheets(2).cells(fila2 + 3, 2) = serie & " " & folio
                xlWorkBook.Sheets(2).cells(fila2 + 3, 3) = xmlfecha
                xlWorkBook.Sheets(2).cells(fila2 + 3, 4) = tipoDeComprobante
                xlWorkBook.Sheets(2).cells(fila2 + 3, 5) = ESTADO
                xlWorkBook.Sheets(2).cells(fila2 + 3, 6) = rfcemisor
                xlWorkBook.Sheets(2).cells(fila2 + 3, 7) = nombreemisor
                xlWorkBook.Sheets(2).cells(fila2 + 3, 8) = sucursal & LugarExpedicion
                xlWorkBook.Sheets(2).cells(fila2 + 3, 9) = rfcreceptor
                xlWorkBook.Sheets(2).cells(fila2 + 3, 10) = nombrereceptor
                xlWorkBook.Sheets(2).cells(fila2 + 3, 11) = descripcion2
                If tipoDeComprobante = "E" Then
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 12) = SUBtotal * -1
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 13) = descuento * -1
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 14) = importeiva * -1
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 15) = importeIEPS * -1
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 16) = importeivaretenido * -1
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 17) = importeisrretenido * -1
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 18) = ISH * -1
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 19) = total * -1
                Else
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 12) = SUBtotal
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 13) = descuento
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 14) = importeiva
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 15) = importeIEPS
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 16) = importeivaretenido
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 17) = importeisrretenido
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 18) = ISH
                    xlWorkBook.Sheets(2).cells(fila2 + 3, 19) = total
                End If
                xlWorkBook.Sheets(2).cells(fila2 + 3, 20) = forpago
                xlWorkBook.Sheets(2).cells(fila2 + 3, 21) = metpago
                xlWorkBook.Sheets(2).cells(fila2 + 3, 22) = moneda
                xlWorkBook.Sheets(2).cells(fila2 + 3, 23) = tipocambio
                If tipoDeComprobante = "E" Then
                    textalmacen.WriteLine(uuid & "," & serie & " " & folio & "," & xmlfecha & "," & tipoDeComprobante & "," & ESTADO & "," & rfcemisor & "," & nombreemisor & "," & sucursal & "," & rfcreceptor & "," & nombrereceptor & "," & descripcion2 & ",-" & SUBtotal & ",-" & importeiva & ",-" & importeIEPS & ",-" & importeivaretenido & ",-" & importeisrretenido & ",-" & ISH & ",-" & total & "," & forpago & "," & metpago & "," & moneda & "," & tipocambio)
                Else
                    textalmacen.WriteLine(uuid & "," & serie & " " & folio & "," & xmlfecha & "," & tipoDeComprobante & "," & ESTADO & "," & rfcemisor & "," & nombreemisor & "," & sucursal & "," & rfcreceptor & "," & nombrereceptor & "," & descripcion2 & "," & SUBtotal & "," & importeiva & "," & importeIEPS & "," & importeivaretenido & "," & importeisrretenido & "," & ISH & "," & total & "," & forpago & "," & metpago & "," & moneda & "," & tipocambio)
                End If
                ' fila2 advances only for files that reach this sheet, so its rows stay contiguous
                ' from row 4 while fila1 counts every file.
                fila2 = fila2 + 1
            End If
            ' Same test as the PUE Y PAGO sheet, without the type P clause.
            If metpago = "PUE" And tipoDeComprobante <> "N" Then
                ' Example: a type P file whose metpago is empty reaches PUE Y PAGO but not this
                ' sheet, and a type N file with "PUE" reaches neither.
                xlWorkBook.Sheets(3).cells(fila3 + 3, 1) = uuid
                xlWorkBook.Sheets(3).cells(fila3 + 3, 2) = serie & " " & folio
                xlWorkBook.Sheets(3).cells(fila3 + 3, 3) = xmlfecha
                xlWorkBook.Sheets(3).cells(fila3 + 3, 4) = tipoDeComprobante
                xlWorkBook.Sheets(3).cells(fila3 + 3, 5) = ESTADO
                xlWorkBook.Sheets(3).cells(fila3 + 3, 6) = rfcemisor
                xlWorkBook.Sheets(3).cells(fila3 + 3, 7) = nombreemisor
                xlWorkBook.Sheets(3).cells(fila3 + 3, 8) = sucursal & LugarExpedicion
                xlWorkBook.Sheets(3).cells(fila3 + 3, 9) = rfcreceptor
                xlWorkBook.Sheets(3).cells(fila3 + 3, 10) = nombrereceptor
                xlWorkBook.Sheets(3).cells(fila3 + 3, 11) = descripcion2
                If tipoDeComprobante = "E" Then
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 12) = SUBtotal * -1
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 13) = descuento * -1
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 14) = importeiva * -1
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 15) = importeIEPS * -1
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 16) = importeivaretenido * -1
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 17) = importeisrretenido * -1
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 18) = ISH * -1
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 19) = total * -1
                Else
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 12) = SUBtotal
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 13) = descuento
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 14) = importeiva
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 15) = importeIEPS
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 16) = importeivaretenido
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 17) = importeisrretenido
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 18) = ISH
                    xlWorkBook.Sheets(3).cells(fila3 + 3, 19) = total
                End If
                xlWorkBook.Sheets(3).cells(fila3 + 3, 20) = forpago
                xlWorkBook.Sheets(3).cells(fila3 + 3, 21) = metpago
                xlWorkBook.Sheets(3).cells(fila3 + 3, 22) = moneda
                xlWorkBook.Sheets(3).cells(fila3 + 3, 23) = tipocambio
                If tipoDeComprobante = "E" Then
                    textalmacen.WriteLine(uuid & "," & serie & " " & folio & "," & xmlfecha & "," & tipoDeComprobante & "," & ESTADO & "," & rfcemisor & "," & nombreemisor & "," & sucursal & "," & rfcreceptor & "," & nombrereceptor & "," & descripcion2 & ",-" & SUBtotal & ",-" & importeiva & ",-" & importeIEPS & ",-" & importeivaretenido & ",-" & importeisrretenido & ",-" & ISH & ",-" & total & "," & forpago & "," & metpago & "," & moneda & "," & tipocambio)
                Else
                    textalmacen.WriteLine(uuid & "," & serie & " " & folio & "," & xmlfecha & "," & tipoDeComprobante & "," & ESTADO & "," & rfcemisor & "," & nombreemisor & "," & sucursal & "," & rfcreceptor & "," & nombrereceptor & "," & descripcion2 & "," & SUBtotal & "," & importeiva & "," & importeIEPS & "," & importeivaretenido & "," & importeisrretenido & "," & ISH & "," & total & "," & forpago & "," & metpago & "," & moneda & "," & tipocambio)
                End If
                ' fila3 advances only here, keeping PUE rows contiguous.
                fila3 = fila3 + 1
            End If

            ' There is no type filter here: any file with PPD, including payroll or egreso, goes
            ' to the PPD sheet.
            If metpago = "PPD" Then
                ' Example: a type E file with "PPD" lands here with its amounts negated and gets a
                ' CSV line with "-" prefixes.
                xlWorkBook.Sheets(4).cells(fila4 + 3, 1) = uuid
                xlWorkBook.Sheets(4).cells(fila4 + 3, 2) = serie & " " & folio
                xlWorkBook.Sheets(4).cells(fila4 + 3, 3) = xmlfecha
                xlWorkBook.Sheets(4).cells(fila4 + 3, 4) = tipoDeComprobante
                xlWorkBook.Sheets(4).cells(fila4 + 3, 5) = ESTADO
                xlWorkBook.Sheets(4).cells(fila4 + 3, 6) = rfcemisor
                xlWorkBook.Sheets(4).cells(fila4 + 3, 7) = nombreemisor
                xlWorkBook.Sheets(4).cells(fila4 + 3, 8) = sucursal & LugarExpedicion
                xlWorkBook.Sheets(4).cells(fila4 + 3, 9) = rfcreceptor
                xlWorkBook.Sheets(4).cells(fila4 + 3, 10) = nombrereceptor
                xlWorkBook.Sheets(4).cells(fila4 + 3, 11) = descripcion2
                If tipoDeComprobante = "E" Then
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 12) = SUBtotal * -1
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 13) = descuento * -1
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 14) = importeiva * -1
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 15) = importeIEPS * -1
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 16) = importeivaretenido * -1
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 17) = importeisrretenido * -1
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 18) = ISH * -1
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 19) = total * -1
                Else
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 12) = SUBtotal
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 13) = descuento
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 14) = importeiva
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 15) = importeIEPS
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 16) = importeivaretenido
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 17) = importeisrretenido
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 18) = ISH
                    xlWorkBook.Sheets(4).cells(fila4 + 3, 19) = total
                End If
                xlWorkBook.Sheets(4).cells(fila4 + 3, 20) = forpago
                xlWorkBook.Sheets(4).cells(fila4 + 3, 21) = metpago
                xlWorkBook.Sheets(4).cells(fila4 + 3, 22) = moneda
                xlWorkBook.Sheets(4).cells(fila4 + 3, 23) = tipocambio
                If tipoDeComprobante = "E" Then
                    textalmacen.WriteLine(uuid & "," & serie & " " & folio & "," & xmlfecha & "," & tipoDeComprobante & "," & ESTADO & "," & rfcemisor & "," & nombreemisor & "," & sucursal & "," & rfcreceptor & "," & nombrereceptor & "," & descripcion2 & ",-" & SUBtotal & ",-" & importeiva & ",-" & importeIEPS & ",-" & importeivaretenido & ",-" & importeisrretenido & ",-" & ISH & ",-" & total & "," & forpago & "," & metpago & "," & moneda & "," & tipocambio)
                Else
                    textalmacen.WriteLine(uuid & "," & serie & " " & folio & "," & xmlfecha & "," & tipoDeComprobante & "," & ESTADO & "," & rfcemisor & "," & nombreemisor & "," & sucursal & "," & rfcreceptor & "," & nombrereceptor & "," & descripcion2 & "," & SUBtotal & "," & importeiva & "," & importeIEPS & "," & importeivaretenido & "," & importeisrretenido & "," & ISH & "," & total & "," & forpago & "," & metpago & "," & moneda & "," & tipocambio)

                End If
                fila4 = fila4 + 1
            End If

            ' A payment receipt fills two sheets: the payment-detail columns on COMPLEMENTO DE
            ' PAGO (Sheets(6)) and the general amount columns on PAGO (Sheets(5)).
            If tipoDeComprobante = "P" Then

                ' No sign flip and no descuento here: COMPLEMENTO DE PAGO takes the payment-detail
                ' values in columns 12-21, in the order its headers list them.
                xlWorkBook.Sheets(6).cells(fila6 + 3, 1) = uuid
                xlWorkBook.Sheets(6).cells(fila6 + 3, 2) = serie & " " & folio
                xlWorkBook.Sheets(6).cells(fila6 + 3, 3) = xmlfecha
                xlWorkBook.Sheets(6).cells(fila6 + 3, 4) = tipoDeComprobante
                xlWorkBook.Sheets(6).cells(fila6 + 3, 5) = ESTADO
                xlWorkBook.Sheets(6).cells(fila6 + 3, 6) = rfcemisor
                xlWorkBook.Sheets(6).cells(fila6 + 3, 7) = nombreemisor
                xlWorkBook.Sheets(6).cells(fila6 + 3, 8) = sucursal & LugarExpedicion
                xlWorkBook.Sheets(6).cells(fila6 + 3, 9) = rfcreceptor
                xlWorkBook.Sheets(6).cells(fila6 + 3, 10) = nombrereceptor
                xlWorkBook.Sheets(6).cells(fila6 + 3, 11) = descripcion2
                xlWorkBook.Sheets(6).cells(fila6 + 3, 12) = Monto
                xlWorkBook.Sheets(6).cells(fila6 + 3, 13) = ImpSaldoAnt
                xlWorkBook.Sheets(6).cells(fila6 + 3, 14) = ImpPagado
                xlWorkBook.Sheets(6).cells(fila6 + 3, 15) = ImpSaldoInsoluto
                xlWorkBook.Sheets(6).cells(fila6 + 3, 16) = NumParcialidad
                xlWorkBook.Sheets(6).cells(fila6 + 3, 17) = FechaPago
                xlWorkBook.Sheets(6).cells(fila6 + 3, 18) = FormaDePagoP
                xlWorkBook.Sheets(6).cells(fila6 + 3, 19) = MetodoDePagoDR
                xlWorkBook.Sheets(6).cells(fila6 + 3, 20) = MonedaDR
                xlWorkBook.Sheets(6).cells(fila6 + 3, 21) = IdDocumento
                If tipoDeComprobante = "E" Then
                    textalmacen.WriteLine(uuid & "," & serie & " " & folio & "," & xmlfecha & "," & tipoDeComprobante & "," & ESTADO & "," & rfcemisor & "," & nombreemisor & "," & sucursal & "," & rfcreceptor & "," & nombrereceptor & "," & descripcion2 & ",-" & SUBtotal & ",-" & importeiva & ",-" & importeIEPS & ",-" & importeivaretenido & ",-" & importeisrretenido & ",-" & ISH & ",-" & total & "," & forpago & "," & metpago & "," & moneda & "," & tipocambio)
                Else
                    textalmacen.WriteLine(uuid & "," & serie & " " & folio & "," & xmlfecha & "," & tipoDeComprobante & "," & ESTADO & "," & rfcemisor & "," & nombreemisor & "," & sucursal & "," & rfcreceptor & "," & nombrereceptor & "," & descripcion2 & "," & SUBtotal & "," & importeiva & "," & importeIEPS & "," & importeivaretenido & "," & importeisrretenido & "," & ISH & "," & total & "," & forpago & "," & metpago & "," & moneda & "," & tipocambio)

                End If

                ' The PAGO row uses the common layout. For a pago20 receipt, its amount columns
                ' show the Totales figures that replaced SubTotal, Total and the IVA values.
                xlWorkBook.Sheets(5).cells(fila5 + 3, 1) = uuid
                xlWorkBook.Sheets(5).cells(fila5 + 3, 2) = serie & " " & folio
                xlWorkBook.Sheets(5).cells(fila5 + 3, 3) = xmlfecha
                xlWorkBook.Sheets(5).cells(fila5 + 3, 4) = tipoDeComprobante
                xlWorkBook.Sheets(5).cells(fila5 + 3, 5) = ESTADO
                xlWorkBook.Sheets(5).cells(fila5 + 3, 6) = rfcemisor
                xlWorkBook.Sheets(5).cells(fila5 + 3, 7) = nombreemisor
                xlWorkBook.Sheets(5).cells(fila5 + 3, 8) = sucursal & LugarExpedicion
                xlWorkBook.Sheets(5).cells(fila5 + 3, 9) = rfcreceptor
                xlWorkBook.Sheets(5).cells(fila5 + 3, 10) = nombrereceptor
                xlWorkBook.Sheets(5).cells(fila5 + 3, 11) = descripcion2
                If tipoDeComprobante = "E" Then
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 12) = SUBtotal * -1
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 13) = descuento * -1
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 14) = importeiva * -1
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 15) = importeIEPS * -1
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 16) = importeivaretenido * -1
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 17) = importeisrretenido * -1
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 18) = ISH * -1
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 19) = total * -1
                Else
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 12) = SUBtotal
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 13) = descuento
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 14) = importeiva
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 15) = importeIEPS
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 16) = importeivaretenido
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 17) = importeisrretenido
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 18) = ISH
                    xlWorkBook.Sheets(5).cells(fila5 + 3, 19) = total
                End If
                xlWorkBook.Sheets(5).cells(fila5 + 3, 20) = forpago
                xlWorkBook.Sheets(5).cells(fila5 + 3, 21) = metpago
                xlWorkBook.Sheets(5).cells(fila5 + 3, 22) = moneda
                xlWorkBook.Sheets(5).cells(fila5 + 3, 23) = tipocambio
                If tipoDeComprobante = "E" Then
                    textalmacen.WriteLine(uuid & "," & serie & " " & folio & "," & xmlfecha & "," & tipoDeComprobante & "," & ESTADO & "," & rfcemisor & "," & nombreemisor & "," & sucursal & "," & rfcreceptor & "," & nombrereceptor & "," & descripcion2 & ",-" & SUBtotal & ",-" & importeiva & ",-" & importeIEPS & ",-" & importeivaretenido & ",-" & importeisrretenido & ",-" & ISH & ",-" & total & "," & forpago & "," & metpago & "," & moneda & "," & tipocambio)
                Else
                    textalmacen.WriteLine(uuid & "," & serie & " " & folio & "," & xmlfecha & "," & tipoDeComprobante & "," & ESTADO & "," & rfcemisor & "," & nombreemisor & "," & sucursal & "," & rfcreceptor & "," & nombrereceptor & "," & descripcion2 & "," & SUBtotal & "," & importeiva & "," & importeIEPS & "," & importeivaretenido & "," & importeisrretenido & "," & ISH & "," & total & "," & forpago & "," & metpago & "," & moneda & "," & tipocambio)
                End If
                ' fila5 and fila6 advance only here and together, so the PAGO and COMPLEMENTO DE
                ' PAGO sheets keep matching row numbers for the same receipt.
                fila5 = fila5 + 1
                fila6 = fila6 + 1
            End If

            ' Payroll rows put the payroll totals in columns 12-18 instead of the tax columns.
            If tipoDeComprobante = "N" Then

                xlWorkBook.Sheets(7).cells(fila7 + 3, 1) = uuid
                xlWorkBook.Sheets(7).cells(fila7 + 3, 2) = serie & " " & folio
                xlWorkBook.Sheets(7).cells(fila7 + 3, 3) = xmlfecha
                xlWorkBook.Sheets(7).cells(fila7 + 3, 4) = tipoDeComprobante
                xlWorkBook.Sheets(7).cells(fila7 + 3, 5) = ESTADO
                xlWorkBook.Sheets(7).cells(fila7 + 3, 6) = rfcemisor
                xlWorkBook.Sheets(7).cells(fila7 + 3, 7) = nombreemisor
                xlWorkBook.Sheets(7).cells(fila7 + 3, 8) = sucursal & LugarExpedicion
                xlWorkBook.Sheets(7).cells(fila7 + 3, 9) = rfcreceptor
                xlWorkBook.Sheets(7).cells(fila7 + 3, 10) = nombrereceptor
                xlWorkBook.Sheets(7).cells(fila7 + 3, 11) = descripcion2
                If tipoDeComprobante = "egreso" Then
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 12) = SUBtotal * -1
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 13) = descuento * -1
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 14) = importeiva * -1
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 15) = importeIEPS * -1
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 16) = importeivaretenido * -1
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 17) = importeisrretenido * -1
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 18) = ISH * -1
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 19) = total * -1
                Else
                    ' Columns 12-18 print the payroll variables set in the Nomina, Percepciones
                    ' and Deducciones blocks. Column 19 keeps the invoice total read from the
                    ' Comprobante.
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 12) = TotalPercepciones
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 13) = TotalOtrosPagos
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 14) = TotalDeducciones
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 15) = TotalExento
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 16) = TotalGravado
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 17) = TotalImpuestosRetenidos
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 18) = TotalOtrasDeducciones
                    xlWorkBook.Sheets(7).cells(fila7 + 3, 19) = total
                End If

                xlWorkBook.Sheets(7).cells(fila7 + 3, 20) = FechaInicialPago
                xlWorkBook.Sheets(7).cells(fila7 + 3, 21) = FechaFinalPago
                xlWorkBook.Sheets(7).cells(fila7 + 3, 22) = FechaPago
                xlWorkBook.Sheets(7).cells(fila7 + 3, 23) = NumDiasPagados

                fila7 = fila7 + 1

            End If

            fila1 = fila1 + 1

        Next


        xlWorkBook.Sheets(1).Activate()
        ' After the loop fila1 is one past the last data row, so data runs to row fila1 + 2 and
        ' the totals sit one blank row below, at fila1 + 4. Example: 5 files leave fila1 = 6, data
        ' in rows 4-8, SUM over L2:L8 and totals in row 10. Rows 2-3 are empty, so starting the
        ' sums at row 2 adds nothing.
        xlWorkBook.Sheets(1).cells(fila1 + 4, 11) = "TOTALES"
        ' Column letters L to S are columns 12 to 19, so each formula sums the column it sits in;
        ' the cell in column 12 gets "=SUM(L2:L…)".
        xlWorkBook.Sheets(1).cells(fila1 + 4, 12).formula = "=SUM(L2:L" & fila1 + 2 & ")"
        xlWorkBook.Sheets(1).cells(fila1 + 4, 13).formula = "=SUM(M2:M" & fila1 + 2 & ")"
        xlWorkBook.Sheets(1).cells(fila1 + 4, 14).formula = "=SUM(N2:N" & fila1 + 2 & ")"
        xlWorkBook.Sheets(1).cells(fila1 + 4, 15).formula = "=SUM(O2:O" & fila1 + 2 & ")"
        xlWorkBook.Sheets(1).cells(fila1 + 4, 16).formula = "=SUM(P2:P" & fila1 + 2 & ")"
        xlWorkBook.Sheets(1).cells(fila1 + 4, 17).formula = "=SUM(Q2:Q" & fila1 + 2 & ")"
        xlWorkBook.Sheets(1).cells(fila1 + 4, 18).formula = "=SUM(R2:R" & fila1 + 2 & ")"
        xlWorkBook.Sheets(1).cells(fila1 + 4, 19).formula = "=SUM(S2:S" & fila1 + 2 & ")"
        ' Range and Columns on the Application act on the active sheet, which is why each sheet is
        ' activated before its With block. A block moved away from its Activate formats whichever
        ' sheet is active.
        With xlApp
            ' A1:W1 covers the 23 header cells of this layout.
            .Range("A1:W1").Font.Bold = True
            .Range("A1:W1").HorizontalAlignment = Excel.Constants.xlCenter
            .Range("A1:W1").BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            ' The totals row gets the same thin box border and bold text as the header, across
            ' A-W.
            .Range("A" & fila1 + 4 & ": W" & fila1 + 4).BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            .Range("A" & fila1 + 4 & ": W" & fila1 + 4).Font.Bold = True
            ' AutoFit runs before the fixed widths below, so every column except H and K keeps its
            ' fitted width.
            .Range("A1:AI120").Columns.AutoFit()
            ' Number formatting covers rows 1-500 only, and the AutoFit above fits widths to rows
            ' 1-120 only.
            .Range("L1:S500").Columns.NumberFormat = "#,##0.00"
            ' These widths are set after AutoFit and override it; column K holds the joined
            ' concept descriptions.
            .Columns("H:H").ColumnWidth = 10
            .Columns("K:K").ColumnWidth = 80
        End With

        xlWorkBook.Sheets(2).Activate()

        ' With no rows, fila2 is still 1. TOTALES lands in row 5, and each formula is =SUM(L2:L3),
        ' which adds two blank rows and shows 0.
        xlWorkBook.Sheets(2).cells(fila2 + 4, 11) = "TOTALES"
        xlWorkBook.Sheets(2).cells(fila2 + 4, 12).formula = "=SUM(L2:L" & fila2 + 2 & ")"
        xlWorkBook.Sheets(2).cells(fila2 + 4, 13).formula = "=SUM(M2:M" & fila2 + 2 & ")"
        xlWorkBook.Sheets(2).cells(fila2 + 4, 14).formula = "=SUM(N2:N" & fila2 + 2 & ")"
        xlWorkBook.Sheets(2).cells(fila2 + 4, 15).formula = "=SUM(O2:O" & fila2 + 2 & ")"
        xlWorkBook.Sheets(2).cells(fila2 + 4, 16).formula = "=SUM(P2:P" & fila2 + 2 & ")"
        xlWorkBook.Sheets(2).cells(fila2 + 4, 17).formula = "=SUM(Q2:Q" & fila2 + 2 & ")"
        xlWorkBook.Sheets(2).cells(fila2 + 4, 18).formula = "=SUM(R2:R" & fila2 + 2 & ")"
        xlWorkBook.Sheets(2).cells(fila2 + 4, 19).formula = "=SUM(S2:S" & fila2 + 2 & ")"
        With xlApp
            .Range("A1:W1").Font.Bold = True
            .Range("A1:W1").HorizontalAlignment = Excel.Constants.xlCenter
            .Range("A1:W1").BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            .Range("A" & fila2 + 4 & ": W" & fila2 + 4).BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            .Range("A" & fila2 + 4 & ": W" & fila2 + 4).Font.Bold = True
            .Range("A1:AI120").Columns.AutoFit()
            .Range("L1:S500").Columns.NumberFormat = "#,##0.00"
            .Columns("H:H").ColumnWidth = 10
            .Columns("K:K").ColumnWidth = 80
        End With

        ' PUE, same steps with fila3.
        xlWorkBook.Sheets(3).Activate()
        xlWorkBook.Sheets(3).cells(fila3 + 4, 11) = "TOTALES"
        xlWorkBook.Sheets(3).cells(fila3 + 4, 12).formula = "=SUM(L2:L" & fila3 + 2 & ")"
        xlWorkBook.Sheets(3).cells(fila3 + 4, 13).formula = "=SUM(M2:M" & fila3 + 2 & ")"
        xlWorkBook.Sheets(3).cells(fila3 + 4, 14).formula = "=SUM(N2:N" & fila3 + 2 & ")"
        xlWorkBook.Sheets(3).cells(fila3 + 4, 15).formula = "=SUM(O2:O" & fila3 + 2 & ")"
        xlWorkBook.Sheets(3).cells(fila3 + 4, 16).formula = "=SUM(P2:P" & fila3 + 2 & ")"
        xlWorkBook.Sheets(3).cells(fila3 + 4, 17).formula = "=SUM(Q2:Q" & fila3 + 2 & ")"
        xlWorkBook.Sheets(3).cells(fila3 + 4, 18).formula = "=SUM(R2:R" & fila3 + 2 & ")"
        xlWorkBook.Sheets(3).cells(fila3 + 4, 19).formula = "=SUM(S2:S" & fila3 + 2 & ")"
        With xlApp
            .Range("A1:W1").Font.Bold = True
            .Range("A1:W1").HorizontalAlignment = Excel.Constants.xlCenter
            .Range("A1:W1").BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            .Range("A" & fila3 + 4 & ": W" & fila3 + 4).BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            .Range("A" & fila3 + 4 & ": W" & fila3 + 4).Font.Bold = True
            .Range("A1:AI120").Columns.AutoFit()
            .Range("L1:S500").Columns.NumberFormat = "#,##0.00"
            .Columns("H:H").ColumnWidth = 10
            .Columns("K:K").ColumnWidth = 80
        End With

        ' PPD, same steps with fila4.
        xlWorkBook.Sheets(4).Activate()
        xlWorkBook.Sheets(4).cells(fila4 + 4, 11) = "TOTALES"
        xlWorkBook.Sheets(4).cells(fila4 + 4, 12).formula = "=SUM(L2:L" & fila4 + 2 & ")"
        xlWorkBook.Sheets(4).cells(fila4 + 4, 13).formula = "=SUM(M2:M" & fila4 + 2 & ")"
        xlWorkBook.Sheets(4).cells(fila4 + 4, 14).formula = "=SUM(N2:N" & fila4 + 2 & ")"
        xlWorkBook.Sheets(4).cells(fila4 + 4, 15).formula = "=SUM(O2:O" & fila4 + 2 & ")"
        xlWorkBook.Sheets(4).cells(fila4 + 4, 16).formula = "=SUM(P2:P" & fila4 + 2 & ")"
        xlWorkBook.Sheets(4).cells(fila4 + 4, 17).formula = "=SUM(Q2:Q" & fila4 + 2 & ")"
        xlWorkBook.Sheets(4).cells(fila4 + 4, 18).formula = "=SUM(R2:R" & fila4 + 2 & ")"
        xlWorkBook.Sheets(4).cells(fila4 + 4, 19).formula = "=SUM(S2:S" & fila4 + 2 & ")"
        With xlApp
            .Range("A1:W1").Font.Bold = True
            .Range("A1:W1").HorizontalAlignment = Excel.Constants.xlCenter
            .Range("A1:W1").BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            .Range("A" & fila4 + 4 & ": W" & fila4 + 4).BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            .Range("A" & fila4 + 4 & ": W" & fila4 + 4).Font.Bold = True
            .Range("A1:AI120").Columns.AutoFit()
            .Range("L1:S500").Columns.NumberFormat = "#,##0.00"
            .Columns("H:H").ColumnWidth = 10
            .Columns("K:K").ColumnWidth = 80
        End With

        ' PAGO, same steps with fila5. Because fila5 and fila6 move together, its TOTALES row
        ' matches the one on COMPLEMENTO DE PAGO.
        xlWorkBook.Sheets(5).Activate()
        xlWorkBook.Sheets(5).cells(fila5 + 4, 11) = "TOTALES"
        xlWorkBook.Sheets(5).cells(fila5 + 4, 12).formula = "=SUM(L2:L" & fila5 + 2 & ")"
        xlWorkBook.Sheets(5).cells(fila5 + 4, 13).formula = "=SUM(M2:M" & fila5 + 2 & ")"
        xlWorkBook.Sheets(5).cells(fila5 + 4, 14).formula = "=SUM(N2:N" & fila5 + 2 & ")"
        xlWorkBook.Sheets(5).cells(fila5 + 4, 15).formula = "=SUM(O2:O" & fila5 + 2 & ")"
        xlWorkBook.Sheets(5).cells(fila5 + 4, 16).formula = "=SUM(P2:P" & fila5 + 2 & ")"
        xlWorkBook.Sheets(5).cells(fila5 + 4, 17).formula = "=SUM(Q2:Q" & fila5 + 2 & ")"
        xlWorkBook.Sheets(5).cells(fila5 + 4, 18).formula = "=SUM(R2:R" & fila5 + 2 & ")"
        xlWorkBook.Sheets(5).cells(fila5 + 4, 19).formula = "=SUM(S2:S" & fila5 + 2 & ")"
        With xlApp
            .Range("A1:W1").Font.Bold = True
            .Range("A1:W1").HorizontalAlignment = Excel.Constants.xlCenter
            .Range("A1:W1").BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            .Range("A" & fila5 + 4 & ": W" & fila5 + 4).BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            .Range("A" & fila5 + 4 & ": W" & fila5 + 4).Font.Bold = True
            .Range("A1:AI120").Columns.AutoFit()
            .Range("L1:S500").Columns.NumberFormat = "#,##0.00"
            ' Visual Basic member names are case-insensitive, so columnWidth and ColumnWidth set
            ' the same property.
            .Columns("H:H").columnWidth = 10
            .Columns("K:K").ColumnWidth = 80
        End With

        ' COMPLEMENTO DE PAGO places its totals row by fila6.
        xlWorkBook.Sheets(6).Activate()
        xlWorkBook.Sheets(6).cells(fila6 + 4, 11) = "TOTALES"
        ' Only Monto, ImpSaldoAnt, ImpPagado and ImpSaldoInsoluto (L-O) are summed; the columns
        ' after them hold counts, dates and codes.
        xlWorkBook.Sheets(6).cells(fila6 + 4, 12).formula = "=SUM(L2:L" & fila6 + 2 & ")"
        xlWorkBook.Sheets(6).cells(fila6 + 4, 13).formula = "=SUM(M2:M" & fila6 + 2 & ")"
        xlWorkBook.Sheets(6).cells(fila6 + 4, 14).formula = "=SUM(N2:N" & fila6 + 2 & ")"
        xlWorkBook.Sheets(6).cells(fila6 + 4, 15).formula = "=SUM(O2:O" & fila6 + 2 & ")"
        With xlApp
            .Range("A1:W1").Font.Bold = True
            .Range("A1:W1").HorizontalAlignment = Excel.Constants.xlCenter
            .Range("A1:W1").BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            .Range("A" & fila6 + 4 & ": W" & fila6 + 4).BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            .Range("A" & fila6 + 4 & ": W" & fila6 + 4).Font.Bold = True
            .Range("A1:AI120").Columns.AutoFit()
            ' The two-decimal format spans L-Q, which takes in NumParcialidad (P) and FechaPago
            ' (Q) as well as the four summed columns.
            .Range("L1:Q500").Columns.NumberFormat = "#,##0.00"
            .Columns("H:H").ColumnWidth = 10
            ' Column K, the description, is set to 5 here instead of 80, keeping it narrow on this
            ' sheet.
            .Columns("K:K").ColumnWidth = 5
        End With

        ' NOMINAS sums L-S, the seven payroll totals and the invoice total, with fila7 as its
        ' counter.
        xlWorkBook.Sheets(7).Activate()
        xlWorkBook.Sheets(7).cells(fila7 + 4, 11) = "TOTALES"
        xlWorkBook.Sheets(7).cells(fila7 + 4, 12).formula = "=SUM(L2:L" & fila7 + 2 & ")"
        xlWorkBook.Sheets(7).cells(fila7 + 4, 13).formula = "=SUM(M2:M" & fila7 + 2 & ")"
        xlWorkBook.Sheets(7).cells(fila7 + 4, 14).formula = "=SUM(N2:N" & fila7 + 2 & ")"
        xlWorkBook.Sheets(7).cells(fila7 + 4, 15).formula = "=SUM(O2:O" & fila7 + 2 & ")"
        xlWorkBook.Sheets(7).cells(fila7 + 4, 16).formula = "=SUM(P2:P" & fila7 + 2 & ")"
        xlWorkBook.Sheets(7).cells(fila7 + 4, 17).formula = "=SUM(Q2:Q" & fila7 + 2 & ")"
        xlWorkBook.Sheets(7).cells(fila7 + 4, 18).formula = "=SUM(R2:R" & fila7 + 2 & ")"
        xlWorkBook.Sheets(7).cells(fila7 + 4, 19).formula = "=SUM(S2:S" & fila7 + 2 & ")"

        With xlApp
            .Range("A1:W1").Font.Bold = True
            .Range("A1:W1").HorizontalAlignment = Excel.Constants.xlCenter
            .Range("A1:W1").BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            .Range("A" & fila7 + 4 & ": W" & fila7 + 4).BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            .Range("A" & fila7 + 4 & ": W" & fila7 + 4).Font.Bold = True
            .Range("A1:AI120").Columns.AutoFit()
            .Range("L1:S500").Columns.NumberFormat = "#,##0.00"
            .Columns("H:H").ColumnWidth = 10
            .Columns("K:K").ColumnWidth = 80
        End With

        ' Combustible's totals row follows fila9, the fuel tax-line counter, not the number of
        ' fuel invoices. Three tax lines leave fila9 = 4, with data in rows 4-6 and TOTALES in row
        ' 8.
        xlWorkBook.Sheets(8).Activate()
        xlWorkBook.Sheets(8).cells(fila9 + 4, 11) = "TOTALES"
        ' Sums Cantidad (P), the concept Importe (U) and the tax Importe (X). The other fuel
        ' columns hold identifiers, dates, codes or unit prices.
        xlWorkBook.Sheets(8).cells(fila9 + 4, 16).formula = "=SUM(P2:P" & fila9 + 2 & ")"
        xlWorkBook.Sheets(8).cells(fila9 + 4, 21).formula = "=SUM(U2:U" & fila9 + 2 & ")"
        xlWorkBook.Sheets(8).cells(fila9 + 4, 24).formula = "=SUM(X2:X" & fila9 + 2 & ")"

        With xlApp
            ' A1:X1 because this sheet has 24 header columns.
            .Range("A1:X1").Font.Bold = True
            .Range("A1:X1").HorizontalAlignment = Excel.Constants.xlCenter
            .Range("A1:X1").BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            .Range("A" & fila9 + 4 & ": X" & fila9 + 4).BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
            .Range("A" & fila9 + 4 & ": X" & fila9 + 4).Font.Bold = True
            .Range("A1:AI120").Columns.AutoFit()
            ' Only the three summed columns get the two-decimal format.
            .Range("P1:P500").Columns.NumberFormat = "#,##0.00"
            .Range("U1:U500").Columns.NumberFormat = "#,##0.00"
            .Range("X1:X500").Columns.NumberFormat = "#,##0.00"
            ' Format "0" shows the Identificador column as a whole number rather than in exponent
            ' form.
            .Range("L1:L500").Columns.NumberFormat = "0"
            ' D (type), Q (TipoCombustible) and H (place) are narrowed after AutoFit, overriding
            ' the fitted widths.
            .Columns("D:D").columnWidth = 3
            .Columns("Q:Q").columnWidth = 3
            .Columns("H:H").columnWidth = 5
            .Columns("K:K").ColumnWidth = 40
        End With

        xlWorkBook.Sheets(1).Activate()
        ' The name takes the first seven characters of xmlfecha from the last file read, the
        ' YYYY-MM part of an ISO timestamp.
        xlWorkBook.SaveAs(myStream & "\" & RFCCONT & " " & Mid(xmlfecha, 1, 7) & ".xlsx")

        ' The workbook is saved before Quit, so closing the Excel instance loses nothing.
        xlApp.Quit()
        ' Clearing the variables drops this code's references to the COM objects after Quit.
        xlWorkBook = Nothing
        xlApp = Nothing
        ' Opens the saved file with its associated program, in a process separate from xlApp.
        Process.Start(myStream & "\" & RFCCONT & " " & Mid(xmlfecha, 1, 7) & ".xlsx")
        ' The bar is hidden only on this path. The cancel exit returns before it is ever shown.
        ProgressBar1.Visible = False
        ' Closing flushes the buffered CSV lines; until then the file on disk may lack rows.
        textalmacen.Close()
        ' Opened only after Close, so the program that shows the CSV sees every line written in
        ' this run.
        Process.Start(myStream & "\" & RFCCONT & "Hoja de Datos.CSV")
    End Sub

End Class
