' Exports the electronic invoices (CFDI) listed in three list boxes. It downloads each XML and any
' linked PDFs using the embedded browser's cookies, reads key fields from the XML, and writes one
' row per invoice to a CSV file and to an Excel workbook that ends with a totals row. When no PDF
' was downloaded for an XML, a one-page printable version is drawn with PdfSharp. Files are saved
' first under a numeric index and then renamed after the UUID found in the stamp; the numeric
' prefix of each PDF link ties it to the XML with the same index. A registration check against a
' remote response caps each list at 25 items when it fails, and all state lives in the click
' handler's locals, carried from one XML to the next.
Imports System.Net
Imports PdfSharp.Pdf
Imports PdfSharp.Fonts
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout
Imports System.Xml
Imports Microsoft.Office.Interop


Partial Public Class Form1
    ''' <summary>
    ''' Runs the whole export on the UI thread in this order: checks, folder choice, downloads of
    ''' cancellation PDFs (ListBox3), invoice PDFs (ListBox2) and XMLs (ListBox1), then per-XML
    ''' parsing, PDF drawing, CSV and Excel output, and finally opens both result files.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click

        ' The hidden browser requests a registration page whose address ends with the machine name
        ' and user name; its DocumentText is what both registration checks compare against.
        Dim MyInstance As New WebBrowser
        ' myDoc is the page currently shown in WebBrowser1; its URL and the label holding the
        ' authenticated RFC are read from it below.
        Dim myDoc As HtmlDocument = WebBrowser1.Document
        Dim xInstance As HtmlDocument
        MyInstance.Navigate("http://www.proveedor.example/5" & System.Windows.Forms.SystemInformation.ComputerName & System.Windows.Forms.SystemInformation.UserName)
        xInstance = MyInstance.Document
        Dim myImgCollection As HtmlElementCollection = myDoc.Images
        Dim inicio As Integer
        Dim fldr As New FolderBrowserDialog
        Dim fecha As String
        ' Kept as the text found in the XML, so the CSV gets subtotal and total exactly as written
        ' in the document.
        Dim total, subtotal As String
        Dim rfce As String
        Dim rfcr As String
        Dim concepto As String
        ' trasimporte and iepsimporte hold transferred IVA and IEPS, retimporte2 withheld IVA and
        ' retimporte withheld ISR; all four are sums reset for each XML.
        Dim trasimporte As Double
        Dim iepsimporte As Double
        Dim retimporte As Double
        Dim retimporte2 As Double
        Dim tiporetencion As String
        Dim tipotraslado As String
        Dim uuid As String
        Dim UUIDfecha As String
        Dim selloCFD As String
        Dim selloSAT As String
        Dim noCertificadoSAT As String
        Dim versionCFD As String
        ' interA, interB and interC are the numbers of items actually processed from ListBox1,
        ' ListBox2 and ListBox3.
        Dim interA As Short
        Dim interB As Short
        Dim interC As Short
        Dim nombre As String
        Dim nombrec As String
        Dim tipoCFDI As String
        Dim serie2 As String
        Dim folio2 As String
        Dim sello2 As String
        Dim forma As String
        Dim noCertificado2 As String
        Dim certificado2 As String
        Dim metodo As String
        Dim lugara As String
        Dim Moneda2 As String
        Dim TipoCambio2 As String

        Dim CondicionesDePago As String
        Dim Formadepago As String
        Dim MetodoDePago As String
        Dim NumCtaPago As String
        Dim cancelado As String
        Dim direccion As String
        Dim descripciones As String
        ' Excel is started before any check; both early exits below call Quit so the instance does
        ' not stay running.
        Dim objExcel As New Excel.Application
        Dim objBooks As Excel.Workbook = objExcel.Workbooks.Add()

        ' The Encrypt result for machine name plus user name is compared, trimmed, with the
        ' registration page text. Either branch only shows a message and carries on; the limit
        ' itself is applied further down. The serial shown to the user is that value reversed.
        If Trim(Crypto.Encrypt(System.Windows.Forms.SystemInformation.ComputerName + System.Windows.Forms.SystemInformation.UserName, "CLAVE_DE_LICENCIA")) <> Trim(MyInstance.DocumentText) Then
            MsgBox("Esta función no esta activa para el serial " + StrReverse(Trim(Crypto.Encrypt(System.Windows.Forms.SystemInformation.ComputerName + System.Windows.Forms.SystemInformation.UserName, "CLAVE_DE_LICENCIA"))) + " si requieres bajar mas de 500 comprobantes por mes solicita la activacion a soporte@proveedor.example")

        Else
            MsgBox(StrReverse(Trim(Crypto.Encrypt(System.Windows.Forms.SystemInformation.ComputerName + System.Windows.Forms.SystemInformation.UserName, "CLAVE_DE_LICENCIA"))) + " Programa Registrado, Gracias por su Apoyo")

        End If
        ' Requires the browser to be on a query results page, detected only by "Consulta"
        ' appearing in its URL; otherwise nothing is downloaded.
        If InStr(myDoc.Url.ToString, "Consulta") = 0 Then
            MsgBox("Por Favor, realice una consulta de Comprobantes Emitidos o Recibidos, Primero")
            objExcel.Quit()
        Else
            ' Drops the first 16 characters of the label text and trims the rest; that value names
            ' both the CSV and the .xlsx written into the chosen folder.
            Dim filename As String = Trim(Mid(myDoc.GetElementById("ctl00_LblRfcAutenticado").OuterText, 17))
            Dim textalmacen As System.IO.StreamWriter
            Dim dir As String = "c:\"
            If fldr.ShowDialog = Windows.Forms.DialogResult.OK Then
                dir = fldr.SelectedPath


                ' The file is deleted first, so opening it for append on the next line starts an
                ' empty file.
                If My.Computer.FileSystem.FileExists(dir & "\" & filename & ".CSV") = True Then My.Computer.FileSystem.DeleteFile(dir & "\" & filename & ".CSV")

                textalmacen = My.Computer.FileSystem.OpenTextFileWriter(dir & "\" & filename & ".CSV", True)
                ' The CSV starts with a notice line naming the folder, so the column header is the
                ' second line and data starts on the third.
                textalmacen.WriteLine("soporte@proveedor.example Sus Archivos XML se guardaron en " & dir)
                textalmacen.WriteLine("UUID,FOLIO,FECHA,TIPO CFDI,ESTADO,RFC EMISOR,NOMBRE EMISOR,SUCURSAL,RFC RECEPTOR,NOMBRE RECEPTOR,DESCRIPCION,SUBTOTAL,IVA,IEPS,IVA RETENIDO,ISR RETENIDO,TOTAL,Condiciones de pago,Método de pago,Moneda,Tipo de Cambio")

            Else
                ' Cancelled: nothing is downloaded, rather than into the drive root.
                objExcel.Quit()
                Exit Sub
            End If
            ' Row 1 of the first sheet gets the same 21 headers as the CSV, in columns A through
            ' U.
            objBooks.Sheets(1).cells(1, 1) = "UUID"
            objBooks.Sheets(1).cells(1, 2) = "FOLIO"
            objBooks.Sheets(1).cells(1, 3) = "FECHA"
            objBooks.Sheets(1).cells(1, 4) = "TIPO CFDI"
            objBooks.Sheets(1).cells(1, 5) = "ESTADO"
            objBooks.Sheets(1).cells(1, 6) = "RFC EMISOR"
            objBooks.Sheets(1).cells(1, 7) = "NOMBRE EMISOR"
            objBooks.Sheets(1).cells(1, 8) = "SUCURSAL"
            objBooks.Sheets(1).cells(1, 9) = "RFC RECEPTOR"
            objBooks.Sheets(1).cells(1, 10) = "NOMBRE RECEPTOR"
            objBooks.Sheets(1).cells(1, 11) = "DESCRIPCION"
            objBooks.Sheets(1).cells(1, 12) = "SUBTOTAL"
            objBooks.Sheets(1).cells(1, 13) = "IVA"
            objBooks.Sheets(1).cells(1, 14) = "IEPS"
            objBooks.Sheets(1).cells(1, 15) = "IVA RETENIDO"
            objBooks.Sheets(1).cells(1, 16) = "ISR RETENIDO"
            objBooks.Sheets(1).cells(1, 17) = "TOTAL"
            objBooks.Sheets(1).cells(1, 18) = "Condiciones de pago"
            objBooks.Sheets(1).cells(1, 19) = "Método de pago"
            objBooks.Sheets(1).cells(1, 20) = "Moneda"
            objBooks.Sheets(1).cells(1, 21) = "Tipo de Cambio"

            ' Called before the lists are read; the progress bar maximum is taken from ListBox1
            ' afterwards.
            nuevaconsulta()

            ' The maximum counts every ListBox1 item, even when only 25 are processed.
            ProgressBar1.Maximum = ListBox1.Items.Count

            Dim url As String
            Dim numeroArchivo As Long
            Dim client As New WebClient()
            ' One WebClient serves all downloads; the Cookie header is set once from
            ' GetGlobalCookies for the page URL, so every request carries the browser session's
            ' cookies.
            client.Headers.Add(HttpRequestHeader.Cookie, GetGlobalCookies(WebBrowser1.Document.Url.ToString))
            ' Second registration check: on failure the user sees the serial, a mail draft with
            ' the serial in its subject is opened, and each list is capped at 25 items
            ' independently of the others.
            If Trim(Crypto.Encrypt(System.Windows.Forms.SystemInformation.ComputerName + System.Windows.Forms.SystemInformation.UserName, "CLAVE_DE_LICENCIA")) <> Trim(MyInstance.DocumentText) Then
                MsgBox("Programa no registrado uso limitado a 25 registros")
                MsgBox("favor de registrar su programa " + StrReverse(Trim(Crypto.Encrypt(System.Windows.Forms.SystemInformation.ComputerName + System.Windows.Forms.SystemInformation.UserName, "CLAVE_DE_LICENCIA"))))
                Process.Start("mailto: soporte@proveedor.example?subject=solicitud de registro " + StrReverse(Trim(Crypto.Encrypt(System.Windows.Forms.SystemInformation.ComputerName + System.Windows.Forms.SystemInformation.UserName, "CLAVE_DE_LICENCIA"))) + "&body=Favor de anexar su comprobante y datos, gracias por su apoyo")
                If ListBox3.Items.Count > 25 Then interC = 25 Else interC = ListBox3.Items.Count
                If ListBox2.Items.Count > 25 Then interB = 25 Else interB = ListBox2.Items.Count
                If ListBox1.Items.Count > 25 Then interA = 25 Else interA = ListBox1.Items.Count
            Else
                interC = ListBox3.Items.Count
                interB = ListBox2.Items.Count
                interA = ListBox1.Items.Count
            End If
            ' Cancellation PDFs come first; their numeric prefix has to equal the index of the
            ' matching XML in ListBox1, because the XML loop looks for "<index>cancelacion.pdf" to
            ' mark an invoice as cancelled.
            For i As Integer = 0 To interC - 1
                url = ListBox3.Items(i).ToString.Trim
                inicio = InStr(url, "h")
                numeroArchivo = CLng(url.Substring(0, inicio - 1))
                url = url.Substring(inicio - 1)
                client.DownloadFile(url, dir & "\" & numeroArchivo & "cancelacion.pdf")
            Next

            ' Invoice PDFs use the same number-then-URL format; a file saved as "<index>.pdf" is
            ' kept for the XML of that index instead of drawing a new PDF.
            For i As Integer = 0 To interB - 1
                url = ListBox2.Items(i).ToString.Trim
                inicio = InStr(url, "h")
                numeroArchivo = CLng(url.Substring(0, inicio - 1))
                url = url.Substring(inicio - 1)
                client.DownloadFile(url, dir & "\" & numeroArchivo & ".pdf")
            Next

            ' Each XML is saved as "<j>.xml" so the PDFs downloaded above, named by the same
            ' index, can be matched to it before everything is renamed by UUID.
            For j = 0 To interA - 1
                ProgressBar1.Value = j
                url = ListBox1.Items(j).ToString.Trim
                client.DownloadFile(url, dir & "\" & j & ".xml")
                ' Only the sums, concept text, descriptions and state are reset per file; the
                ' other fields (uuid, fecha, names and the rest) keep the previous document's
                ' values until this document overwrites them.
                trasimporte = 0
                iepsimporte = 0
                retimporte2 = 0
                retimporte = 0
                concepto = ""
                descripciones = ""
                ' Default state; it becomes CANCELADO only when a cancellation PDF with this index
                ' was downloaded.
                cancelado = "VIGENTE"
                Dim reader As New XmlTextReader(dir & "\" & j & ".xml")

                reader.WhitespaceHandling = WhitespaceHandling.None
                ' With no resolver, external DTDs and entities referenced by the XML are not
                ' fetched.
                reader.XmlResolver = Nothing
                ' The array holds 21 lines, indices 0 to 20. From the 22nd cfdi:Concepto on, each
                ' one is written into slot 20. Unused slots stay Nothing and print as blank lines.
                Dim lineasConcepto(20) As String
                ' tot is the next free slot in lineasConcepto.
                Dim tot As Integer = 0
                ' Single forward pass; each field comes from the element of that name wherever it
                ' occurs. A repeated element overwrites earlier values, except tax amounts, which
                ' are summed, and concepts, which are appended.
                While (reader.Read())
                    Dim nodeType As XmlNodeType = reader.NodeType
                    Select Case nodeType
                        Case XmlNodeType.Element
                            ' Attribute names are case-sensitive. When MoveToAttribute finds no
                            ' attribute it returns False and leaves the reader where it was.
                            ' reader.Value then still returns the last attribute found, so an
                            ' optional one is sought from the element, whose Value is "".
                            If reader.Name = "cfdi:Comprobante" Then
                                reader.MoveToAttribute("fecha")
                                fecha = reader.Value
                                reader.MoveToAttribute("subTotal")
                                subtotal = reader.Value
                                reader.MoveToAttribute("total")
                                total = reader.Value
                                reader.MoveToAttribute("tipoDeComprobante")
                                tipoCFDI = reader.Value
                                reader.MoveToElement()
                                reader.MoveToAttribute("serie")
                                serie2 = reader.Value
                                reader.MoveToElement()
                                reader.MoveToAttribute("folio")
                                folio2 = reader.Value
                                reader.MoveToAttribute("sello")
                                sello2 = reader.Value
                                reader.MoveToAttribute("formaDePago")
                                forma = reader.Value
                                reader.MoveToAttribute("noCertificado")
                                noCertificado2 = reader.Value
                                reader.MoveToAttribute("certificado")
                                certificado2 = reader.Value
                                reader.MoveToAttribute("metodoDePago")
                                metodo = reader.Value
                                reader.MoveToAttribute("LugarExpedicion")
                                lugara = reader.Value
                                reader.MoveToAttribute("Moneda")
                                ' MoveToAttribute is called twice and the If uses the second
                                ' result, so an absent Moneda gives "" rather than the value of
                                ' the last attribute found; the same pattern follows for the other
                                ' optional attributes.
                                If reader.MoveToAttribute("Moneda") = False Then
                                    Moneda2 = ""
                                Else
                                    Moneda2 = reader.Value
                                End If
                                reader.MoveToAttribute("TipoCambio")
                                If reader.MoveToAttribute("TipoCambio") = False Then
                                    TipoCambio2 = ""
                                Else
                                    TipoCambio2 = reader.Value
                                End If
                                reader.MoveToAttribute("condicionesDePago")
                                If reader.MoveToAttribute("condicionesDePago") = False Then
                                    CondicionesDePago = ""
                                Else
                                    CondicionesDePago = reader.Value
                                End If

                                ' formaDePago was already read into forma; Formadepago holds the
                                ' same value but is "" when absent, and it is the one printed on
                                ' the PDF.
                                reader.MoveToAttribute("formaDePago")
                                If reader.MoveToAttribute("formaDePago") = False Then
                                    Formadepago = ""
                                Else
                                    Formadepago = reader.Value
                                End If
                                reader.MoveToAttribute("metodoDePago")
                                If reader.MoveToAttribute("metodoDePago") = False Then
                                    MetodoDePago = ""
                                Else
                                    MetodoDePago = reader.Value
                                End If
                                reader.MoveToAttribute("NumCtaPago")
                                If reader.MoveToAttribute("NumCtaPago") = False Then
                                    NumCtaPago = ""
                                Else
                                    NumCtaPago = reader.Value
                                End If

                            End If
                            ' Commas in the issuer name become spaces so the name stays in one CSV
                            ' column. direccion is cleared here so a document without ExpedidoEn
                            ' gets an empty SUCURSAL instead of the previous document's address.
                            If reader.Name = "cfdi:Emisor" Then
                                reader.MoveToAttribute("rfc")
                                rfce = reader.Value
                                reader.MoveToElement()
                                reader.MoveToAttribute("nombre")
                                nombre = Replace(reader.Value, ",", " ")
                                direccion = ""
                            End If
                            If reader.Name = "cfdi:ExpedidoEn" Then
                                reader.MoveToAttribute("calle")
                                ' Each address part loses CR and LF and has commas replaced by
                                ' spaces, and the parts are joined with single spaces; a missing
                                ' part adds "" because the reader is back on the element, which
                                ' leaves a doubled space.
                                direccion = Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                                reader.MoveToElement()
                                reader.MoveToAttribute("noExterior")
                                direccion = direccion & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                                reader.MoveToElement()
                                reader.MoveToAttribute("colonia")
                                direccion = direccion & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                                reader.MoveToElement()
                                reader.MoveToAttribute("municipio")
                                direccion = direccion & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                                reader.MoveToElement()
                                reader.MoveToAttribute("estado")
                                direccion = direccion & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                                reader.MoveToElement()
                                reader.MoveToAttribute("codigoPostal")
                                direccion = direccion & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                            End If
                            If reader.Name = "cfdi:Receptor" Then
                                reader.MoveToAttribute("rfc")
                                rfcr = reader.Value
                                reader.MoveToElement()
                                reader.MoveToAttribute("nombre")
                                ' Same comma replacement as for the issuer, for the CSV.
                                nombrec = Replace(reader.Value, ",", " ")
                            End If
                            ' Builds one fixed-width PDF line per concept: " cantidad descripcion"
                            ' padded or cut to 69 characters, then valorUnitario right-aligned in
                            ' 11 and importe in 13, 93 in all. Example: "2", "Tornillo", "15.50",
                            ' "31.00" gives " 2 Tornillo" plus 58 spaces, then 6 spaces and
                            ' "15.50", then 8 spaces and "31.00". Right keeps only the last 11 or
                            ' 13 characters of a longer value.
                            If reader.Name = "cfdi:Concepto" Then
                                reader.MoveToAttribute("cantidad")
                                concepto = concepto & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                                reader.MoveToAttribute("descripcion")
                                concepto = concepto & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                                ' reader is still on "descripcion" here, so descripciones gathers every
                                ' description for the summary's DESCRIPCION column.
                                descripciones = descripciones & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                                reader.MoveToAttribute("valorUnitario")
                                concepto = Strings.Left(concepto & StrDup(69, " "), 69) & Strings.Right(StrDup(11, " ") & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " "), 11)
                                reader.MoveToAttribute("importe")
                                concepto = concepto & Strings.Right(StrDup(13, " ") & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " "), 13)
                                If tot > 20 Then
                                    tot = 20
                                End If
                                lineasConcepto(tot) = concepto
                                tot = tot + 1
                                ' concepto is cleared for the next concept, so every line starts
                                ' from an empty string.
                                concepto = ""
                            End If
                            ' Withheld taxes from every Retencion element are summed by impuesto:
                            ' "IVA" into retimporte2 (IVA RETENIDO column) and "ISR" into
                            ' retimporte (ISR RETENIDO column); any other value is ignored.
                            If reader.Name = "cfdi:Retencion" Then
                                reader.MoveToAttribute("impuesto")
                                tiporetencion = reader.Value
                                If tiporetencion = "IVA" Then
                                    reader.MoveToAttribute("importe")
                                    ' CDbl parses with the current culture. The sums are Double,
                                    ' so large amounts keep their cents.
                                    retimporte2 = retimporte2 + CDbl(reader.Value)
                                End If
                                If tiporetencion = "ISR" Then
                                    reader.MoveToAttribute("importe")
                                    retimporte = retimporte + CDbl(reader.Value)
                                End If
                            End If
                            ' The stamp supplies the UUID used for all final file names, plus the
                            ' values that make up the certification chain printed on a drawn PDF.
                            If reader.Name = "tfd:TimbreFiscalDigital" Then
                                reader.MoveToAttribute("UUID")
                                uuid = reader.Value
                                reader.MoveToAttribute("FechaTimbrado")
                                UUIDfecha = reader.Value
                                reader.MoveToAttribute("selloCFD")
                                selloCFD = reader.Value
                                reader.MoveToAttribute("selloSAT")
                                selloSAT = reader.Value
                                reader.MoveToAttribute("version")
                                versionCFD = reader.Value
                                reader.MoveToAttribute("noCertificadoSAT")
                                noCertificadoSAT = reader.Value
                            End If
                            ' Transferred taxes are summed the same way: "IVA" into trasimporte
                            ' and "IEPS" into iepsimporte.
                            If reader.Name = "cfdi:Traslado" Then
                                reader.MoveToAttribute("impuesto")
                                tipotraslado = reader.Value
                                If tipotraslado = "IVA" Then
                                    reader.MoveToAttribute("importe")
                                    trasimporte = trasimporte + CDbl(reader.Value)
                                End If
                                If tipotraslado = "IEPS" Then
                                    reader.MoveToAttribute("importe")
                                    iepsimporte = iepsimporte + CDbl(reader.Value)
                                End If
                            End If

                        Case XmlNodeType.Text
                        Case XmlNodeType.CDATA
                        Case XmlNodeType.ProcessingInstruction
                        Case XmlNodeType.Comment
                        Case XmlNodeType.XmlDeclaration
                        Case XmlNodeType.Document
                        Case XmlNodeType.DocumentType
                        Case XmlNodeType.EntityReference
                        Case XmlNodeType.EndElement
                    End Select
                End While
                ' The reader has to be closed before the rename below, or the XML would still be
                ' held open.
                reader.Close()
                ' uuid becomes a file name, so a character such as "\" or ":" stops the whole run
                ' with an exception before any rename.
                If uuid IsNot Nothing AndAlso uuid.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 Then
                    Throw New ArgumentException("UUID no válido como nombre de archivo: " & uuid)
                End If
                ' RenameFile takes only the new name, so the file stays in dir as "<uuid>.xml"; if
                ' that name already exists, RenameFile throws.
                My.Computer.FileSystem.RenameFile(dir & "\" & j & ".xml", uuid & ".xml")
                ' A PDF downloaded for this index is kept under the UUID name; otherwise one page
                ' is drawn from the parsed fields.
                If My.Computer.FileSystem.FileExists(dir & "\" & j & ".pdf") = True Then
                    My.Computer.FileSystem.RenameFile(dir & "\" & j & ".pdf", uuid & ".pdf")
                Else
                    Dim pdf As New PdfSharp.Pdf.PdfDocument()
                    pdf.Info.Title = uuid
                    Dim pagina As PdfPage = pdf.AddPage()
                    Dim dibujo As XGraphics = XGraphics.FromPdfPage(pagina)
                    ' XTextFormatter wraps text inside the given rectangle, breaking at spaces,
                    ' and only accepts XStringFormats.TopLeft; the centered lines use
                    ' XGraphics.DrawString instead.
                    Dim disenio As XTextFormatter = New XTextFormatter(dibujo)
                    Dim fuente As XFont = New XFont("Verdana", 9, XFontStyle.Bold)
                    Dim fuente2 As XFont = New XFont("Verdana", 9, XFontStyle.Regular)
                    ' Lucida Console is monospaced, so the fixed-width concept lines keep their
                    ' columns aligned.
                    Dim fuente3 As XFont = New XFont("Lucida Console", 9, XFontStyle.Regular)


                    ' Header block: text starts 25 points from the left, one line every 10 points
                    ' from y 43, inside the first red box (y 10 to 85).
                    disenio.DrawString("FOLIO FISCAL:" & uuid, fuente, XBrushes.Black, New XRect(25, 25, pagina.Width.Point, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("No de Serie del CSD: " & noCertificado2, fuente2, XBrushes.Black, New XRect(25, 43, pagina.Width.Point, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Lugar, Fecha y hora de emisión: " & lugara & " " & fecha, fuente2, XBrushes.Black, New XRect(25, 53, pagina.Width.Point, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Efecto del Comprobante: " & tipoCFDI, fuente2, XBrushes.Black, New XRect(25, 63, pagina.Width.Point, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Folio y Serie: " & folio2 & " " & serie2, fuente2, XBrushes.Black, New XRect(25, 73, pagina.Width.Point, pagina.Height.Point), XStringFormats.TopLeft)
                    ' Issuer lines at y 105 to 125 and receiver lines at y 145 to 165 sit inside
                    ' the second box (y 90 to 180).
                    disenio.DrawString(" Emisor:", fuente2, XBrushes.Black, New XRect(25, 105, pagina.Width.Point, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString(rfce, fuente, XBrushes.Black, New XRect(25, 115, pagina.Width.Point, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString(nombre, fuente, XBrushes.Black, New XRect(25, 125, pagina.Width.Point, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString(" Receptor:", fuente2, XBrushes.Black, New XRect(25, 145, pagina.Width.Point, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString(rfcr, fuente, XBrushes.Black, New XRect(25, 155, pagina.Width.Point, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString(nombrec, fuente, XBrushes.Black, New XRect(25, 165, pagina.Width.Point, pagina.Height.Point), XStringFormats.TopLeft)
                    ' Centered over a 612-point-wide rectangle, so the heading's center is at x
                    ' 306.
                    dibujo.DrawString("DESCRIPCIÓN", fuente, XBrushes.Black, New XRect(0, 190, 612, 190), XStringFormats.TopCenter)
                    ' All 21 slots are drawn every time, 10 points apart from y 210, so the last
                    ' sits at y 410, inside the concept box that spans y 205 to 505.
                    For dessalto = 0 To lineasConcepto.GetUpperBound(0)
                        disenio.DrawString(lineasConcepto(dessalto), fuente3, XBrushes.Black, New XRect(25, dessalto * 10 + 210, pagina.Width.Point - 75, pagina.Height.Point), XStringFormats.TopLeft)
                    Next
                    ' Amounts are right-aligned in a rectangle from x 25 whose width is the page
                    ' width minus 80, so they end 55 points before the right edge. FormatNumber
                    ' converts the string with the current culture; "1500" becomes "1,500.00"
                    ' where commas group thousands, and text it cannot parse throws.
                    disenio.Alignment = XParagraphAlignment.Right
                    disenio.DrawString(FormatNumber(subtotal, 2), fuente, XBrushes.Black, New XRect(25, 530, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString(FormatNumber(trasimporte, 2), fuente, XBrushes.Black, New XRect(25, 540, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString(FormatNumber(iepsimporte, 2), fuente, XBrushes.Black, New XRect(25, 570, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString(FormatNumber(retimporte2, 2), fuente, XBrushes.Black, New XRect(25, 580, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString(FormatNumber(retimporte, 2), fuente, XBrushes.Black, New XRect(25, 590, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    ' FormatCurrency adds the current culture's currency symbol to the total.
                    disenio.DrawString(FormatCurrency(total, 2), fuente, XBrushes.Black, New XRect(25, 610, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.Alignment = XParagraphAlignment.Left
                    ' Labels start at x 350 on the same rows as their amounts; the rows at y 550,
                    ' 560 and 600 stay empty.
                    disenio.DrawString("SUB Total", fuente, XBrushes.Black, New XRect(350, 530, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Importe IVA", fuente, XBrushes.Black, New XRect(350, 540, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Importe IEPS", fuente, XBrushes.Black, New XRect(350, 570, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Importe IVA Retenido", fuente, XBrushes.Black, New XRect(350, 580, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Importe ISR Retenido", fuente, XBrushes.Black, New XRect(350, 590, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Total", fuente, XBrushes.Black, New XRect(350, 610, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.Alignment = XParagraphAlignment.Left
                    ' Payment details reuse the y positions of the totals but are left-aligned
                    ' from x 25, so each line has payment data on the left and an amount on the
                    ' right.
                    disenio.DrawString("Moneda: " & Moneda2, fuente, XBrushes.Black, New XRect(25, 530, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Tipo de cambio: " & TipoCambio2, fuente, XBrushes.Black, New XRect(25, 540, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Condiciones de pago: " & CondicionesDePago, fuente, XBrushes.Black, New XRect(25, 570, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Forma de Pago: " & Formadepago, fuente, XBrushes.Black, New XRect(25, 580, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Método de Pago: " & MetodoDePago, fuente, XBrushes.Black, New XRect(25, 590, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Número de Cuenta: " & NumCtaPago, fuente, XBrushes.Black, New XRect(25, 610, pagina.Width.Point - 80, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Sello digital del CFDI: ", fuente, XBrushes.Black, New XRect(25, 640, 500, pagina.Height.Point), XStringFormats.TopLeft)
                    ' Inserts spaces after characters 92 and 184 so XTextFormatter, which breaks
                    ' only at spaces, can wrap the seal. A 344-character seal gives pieces of 92,
                    ' 92 and 160; Mid past the end returns "", so a short seal only gains trailing
                    ' spaces.
                    selloCFD = Mid(selloCFD, 1, 92) & " " & Mid(selloCFD, 93, 92) & " " & Mid(selloCFD, 185)
                    disenio.DrawString(selloCFD, fuente2, XBrushes.Black, New XRect(25, 650, pagina.Width.Point - 75, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Sello del SAT:", fuente, XBrushes.Black, New XRect(25, 680, pagina.Width.Point - 75, pagina.Height.Point), XStringFormats.TopLeft)
                    selloSAT = Mid(selloSAT, 1, 92) & " " & Mid(selloSAT, 93, 92) & " " & Mid(selloSAT, 185)
                    disenio.DrawString(selloSAT, fuente2, XBrushes.Black, New XRect(25, 690, pagina.Width.Point - 75, pagina.Height.Point), XStringFormats.TopLeft)
                    disenio.DrawString("Cadena Original del complemento de certificación digital del SAT", fuente, XBrushes.Black, New XRect(25, 720, pagina.Width.Point - 75, pagina.Height.Point), XStringFormats.TopLeft)
                    ' selloSAT is reused to hold the "||...||" chain built from the stamp fields
                    ' before the same chunking is applied. The seal goes in without the spaces
                    ' added above for wrapping.
                    selloSAT = "||" & versionCFD & "|" & uuid & "|" & UUIDfecha & "|" & Replace(selloCFD, " ", "") & "|" & noCertificadoSAT & "||"
                    selloSAT = Mid(selloSAT, 1, 92) & " " & Mid(selloSAT, 93, 92) & " " & Mid(selloSAT, 185)
                    disenio.DrawString(selloSAT, fuente2, XBrushes.Black, New XRect(25, 730, pagina.Width.Point - 75, pagina.Height.Point), XStringFormats.TopLeft)
                    dibujo.DrawString("No de Serie del Certificado del SAT:" & noCertificadoSAT, fuente, XBrushes.Black, New XRect(0, 780, 612, 780), XStringFormats.TopCenter)
                    dibujo.DrawString("Fecha y hora de certificación:" & UUIDfecha, fuente, XBrushes.Black, New XRect(0, 800, 612, 800), XStringFormats.TopCenter)
                    dibujo.DrawString("Este documento es una representación impresa de un CFDI", fuente2, XBrushes.Black, New XRect(0, 820, 612, 820), XStringFormats.TopCenter)
                    ' Red outlines: header box, parties box, description heading strip and concept
                    ' box, then a rule at y 635 above the seals.
                    Dim pen As XPen = New XPen(XColor.FromArgb(255, 0, 0))
                    dibujo.DrawRoundedRectangle(pen, 15, 10, 570, 75, 30, 20)
                    dibujo.DrawRoundedRectangle(pen, 15, 90, 570, 90, 30, 20)
                    dibujo.DrawRoundedRectangle(pen, 15, 185, 570, 20, 30, 20)
                    dibujo.DrawRoundedRectangle(pen, 15, 205, 570, 300, 30, 20)
                    dibujo.DrawLine(pen, 15, 635, 580, 635)
                    Dim nombrearchivo As String = dir & "\" & uuid & ".pdf"
                    ' The drawn file takes the UUID name directly, so this branch needs no rename.
                    pdf.Save(nombrearchivo)
                End If
                ' The cancellation PDF is renamed to "<uuid> cancelacion.pdf", with a space, and
                ' the state changes for both the CSV and the sheet.
                If My.Computer.FileSystem.FileExists(dir & "\" & j & "cancelacion.pdf") = True Then
                    My.Computer.FileSystem.RenameFile(dir & "\" & j & "cancelacion.pdf", uuid & " cancelacion.pdf")
                    cancelado = "CANCELADO"
                End If
                ' After the renames these numbered names normally no longer exist; any still
                ' present are deleted so the folder keeps only UUID-named files.
                If My.Computer.FileSystem.FileExists(dir & "\" & j & ".xml") = True Then My.Computer.FileSystem.DeleteFile(dir & "\" & j & ".xml")
                If My.Computer.FileSystem.FileExists(dir & "\" & j & ".pdf") = True Then My.Computer.FileSystem.DeleteFile(dir & "\" & j & ".pdf")

                concepto = Mid(concepto, 1, 40)

                ' For tipoCFDI "egreso" every amount column in the CSV gets a leading "-", so
                ' subtotal "100.00" becomes "-100.00"; the Excel row below keeps the unsigned
                ' values. The Double sums are converted with the current culture, so 16 is written
                ' as "16".
                If tipoCFDI = "egreso" Then textalmacen.WriteLine(uuid & "," & serie2 & " " & folio2 & "," & fecha & "," & tipoCFDI & "," & cancelado & "," & rfce & "," & nombre & "," & direccion & "," & rfcr & "," & nombrec & "," & descripciones & ",-" & subtotal & ",-" & trasimporte & ",-" & iepsimporte & ",-" & retimporte2 & ",-" & retimporte & ",-" & total & "," & CondicionesDePago & "," & MetodoDePago & "," & Moneda2 & "," & TipoCambio2) Else textalmacen.WriteLine(uuid & "," & serie2 & " " & folio2 & "," & fecha & "," & tipoCFDI & "," & cancelado & "," & rfce & "," & nombre & "," & direccion & "," & rfcr & "," & nombrec & "," & descripciones & "," & subtotal & "," & trasimporte & "," & iepsimporte & "," & retimporte2 & "," & retimporte & "," & total & "," & CondicionesDePago & "," & MetodoDePago & "," & Moneda2 & "," & TipoCambio2)
                ' Data row is j + 3, so the first XML lands on row 3 and row 2 stays empty under
                ' the headers. Subtotal and total go in as the XML text and the sums as numbers.
                objBooks.Sheets(1).cells(j + 3, 1) = uuid
                objBooks.Sheets(1).cells(j + 3, 2) = serie2 & " " & folio2
                objBooks.Sheets(1).cells(j + 3, 3) = fecha
                objBooks.Sheets(1).cells(j + 3, 4) = tipoCFDI
                objBooks.Sheets(1).cells(j + 3, 5) = cancelado
                objBooks.Sheets(1).cells(j + 3, 6) = rfce
                objBooks.Sheets(1).cells(j + 3, 7) = nombre
                objBooks.Sheets(1).cells(j + 3, 8) = direccion
                objBooks.Sheets(1).cells(j + 3, 9) = rfcr
                objBooks.Sheets(1).cells(j + 3, 10) = nombrec
                objBooks.Sheets(1).cells(j + 3, 11) = descripciones
                objBooks.Sheets(1).cells(j + 3, 12) = subtotal
                objBooks.Sheets(1).cells(j + 3, 13) = trasimporte
                objBooks.Sheets(1).cells(j + 3, 14) = iepsimporte
                objBooks.Sheets(1).cells(j + 3, 15) = retimporte2
                objBooks.Sheets(1).cells(j + 3, 16) = retimporte
                objBooks.Sheets(1).cells(j + 3, 17) = total
                objBooks.Sheets(1).cells(j + 3, 18) = CondicionesDePago
                objBooks.Sheets(1).cells(j + 3, 19) = MetodoDePago
                objBooks.Sheets(1).cells(j + 3, 20) = Moneda2
                objBooks.Sheets(1).cells(j + 3, 21) = TipoCambio2
            Next

            client.Dispose()
            ' Called again only when exactly 500 XMLs were processed in this run.
            If interA = 500 Then
                nuevaconsulta()
            End If

            ' Totals go two rows below the last data row. Example: 10 XMLs fill rows 3 to 12, so
            ' the totals are on row 14 and each formula sums rows 2 to 12 of its column, L through
            ' Q.
            objBooks.Sheets(1).cells(interA + 4, 11) = "TOTALES"
            objBooks.Sheets(1).cells(interA + 4, 12).formula = "=SUM(L2:L" & interA + 2 & ")"
            objBooks.Sheets(1).cells(interA + 4, 13).formula = "=SUM(M2:M" & interA + 2 & ")"
            objBooks.Sheets(1).cells(interA + 4, 14).formula = "=SUM(N2:N" & interA + 2 & ")"
            objBooks.Sheets(1).cells(interA + 4, 15).formula = "=SUM(O2:O" & interA + 2 & ")"
            objBooks.Sheets(1).cells(interA + 4, 16).formula = "=SUM(P2:P" & interA + 2 & ")"
            objBooks.Sheets(1).cells(interA + 4, 17).formula = "=SUM(Q2:Q" & interA + 2 & ")"


            ' Ranges taken from the application object refer to the active sheet of the new
            ' workbook: bold, centered, boxed headers, a boxed bold totals row, autofit, and two
            ' decimals in L to Q down to row 500.
            With objExcel
                .Range("A1:U1").Font.Bold = True
                .Range("A1:U1").HorizontalAlignment = Excel.Constants.xlCenter
                .Range("A1:U1").BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
                .Range("A" & interA + 4 & ": " & "U" & interA + 4).BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, Excel.XlColorIndex.xlColorIndexAutomatic, 1)
                .Range("A" & interA + 4 & ": " & "U" & interA + 4).Font.Bold = True
                .Range("A1:AI120").Columns.AutoFit()
                .Range("L1:Q500").Columns.NumberFormat = "#,##0.00"
            End With

            ' The workbook is saved beside the CSV as "<filename>.xlsx", then Excel is closed and
            ' the references are released.
            objBooks.SaveAs(dir & "\" & filename & ".xlsx")
            objExcel.Quit()
            objBooks = Nothing
            objExcel = Nothing
            ' The CSV writer is closed only here, after every row has been written.
            textalmacen.Close()
            ProgressBar1.Visible = False

            Me.Cursor = Cursors.Default

            MsgBox("se bajaron " & interA & " Archivos en " & dir & "\", vbInformation, "Servicios Fiscales Ejemplo")
            ' The lists are emptied, so a new run needs a new query to fill them.
            ListBox1.Items.Clear()
            ListBox2.Items.Clear()
            ListBox3.Items.Clear()
            ' Both files are opened with the applications associated with their extensions.
            Process.Start(dir & "\" & filename + ".CSV")
            Process.Start(dir & "\" & filename & ".xlsx")
        End If


    End Sub


End Class
