' Reads one invoice XML file, whose path is held in foundfile, with a forward-only XmlTextReader
' and copies its attribute values into the form's fields for the rest of Form1 to use. DATOSXMLI
' first resets the tax and payroll accumulators, then visits every node once, matching each
' element start tag by its qualified name and reading that element's attributes on the spot, so
' document order decides which value survives when an element repeats. Most attributes are tried
' in a lowercase and then a capitalised spelling, and the capitalised one wins when both exist.
' Concept lines become fixed-width text rows in CUERPO, counted by contador. An Excel application
' is started on entry and quit once the file has been read.
Imports System.Data.SqlClient
Imports System.Xml
Imports Microsoft.Office.Interop
Imports System.Math
Imports System.Drawing.Printing
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.Windows.Forms.DataVisualization.Charting
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Dim nombreemisor As String
    Dim sucursal As String
    Dim FechaTimbrado As String
    Dim selloCFD As String
    Dim selloSAT As String
    Dim Version As String
    Dim nombrereceptor As String
    Dim xmlfecha As String
    Dim total As String
    Dim SUBtotal As String
    Dim descuento As String
    Dim tipoDeComprobante As String
    Dim serie As String
    Dim folio As String
    Dim sello As String
    Dim formaDePago As String
    Dim noCertificado As String
    Dim certificado As String
    Dim metodoDePago As String
    Dim LugarExpedicion As String
    ''' <summary>
    ''' Builds one concept row at a time: quantity and description text, then padding and the
    ''' right-aligned amounts; it is emptied after each row is stored.
    ''' </summary>
    Dim descripcion As String
    ''' <summary>
    ''' Collects only the description texts of every concept in the file, space-separated and never
    ''' truncated; it is emptied at the start of each DATOSXMLI call.
    ''' </summary>
    Dim descripcion2 As String
    ''' <summary>
    ''' Running sum of the IVA amounts from depth-3 cfdi:Traslado elements; pago20:Totales replaces
    ''' rather than adds to it.
    ''' </summary>
    Dim importeiva As Double
    Dim importeIEPS As Double
    ''' <summary>
    ''' Takes the value of the last matching Retencion or pago20:Totales attribute, so it is
    ''' overwritten, not summed.
    ''' </summary>
    Dim importeisrretenido As Double
    Dim importeivaretenido As Double
    Dim impuesto As String
    ''' <summary>
    ''' Set from a local transferred tax whose name matches one of three accepted spellings; the
    ''' last match wins.
    ''' </summary>
    Dim ISH As Double
    Dim ITL As String
    Dim moneda As String
    Dim tipocambio As String
    Dim conpago As String
    Dim forpago As String
    Dim metpago As String
    Dim numcta As String
    ''' <summary>
    ''' One fixed-width text row per cfdi:Concepto, filled from index 0; DATOSXMLI writes up to
    ''' index 30, so the array must be allocated with at least 31 slots before that method runs.
    ''' </summary>
    Dim CUERPO() As String
    ''' <summary>
    ''' Next free CUERPO index, and after parsing the number of rows stored, which is at most 31.
    ''' </summary>
    Dim contador As Integer
    Dim Monto As String
    Dim MonedaP As String
    Dim FormaDePagoP As String
    Dim FechaPago As String
    ''' <summary>
    ''' Declared without an As clause, so it holds whatever is assigned to it, here the attribute
    ''' string.
    ''' </summary>
    Dim ImpSaldoInsoluto
    Dim ImpPagado As String
    Dim ImpSaldoAnt As String
    Dim NumParcialidad As String
    Dim MetodoDePagoDR As String
    Dim MonedaDR As String
    Dim IdDocumento As String
    Dim TotalPercepciones As String
    Dim TotalOtrosPagos As String
    Dim TotalDeducciones As String
    Dim TotalExento As String
    ''' <summary>
    ''' Declared without an As clause; it holds the Integer 0 after a reset, or the attribute string
    ''' once TotalGravado is read.
    ''' </summary>
    Dim TotalGravado
    Dim TotalImpuestosRetenidos As String
    Dim TotalOtrasDeducciones As String
    Dim FechaInicialPago As String
    Dim FechaFinalPago As String
    Dim NumDiasPagados As String
    ''' <summary>
    ''' DATOSXMLI only ever sets this to True, when an ecc12 fuel concept element is seen; it does
    ''' not set it back to False.
    ''' </summary>
    Dim COMBUSTIBLE As Boolean
    Dim CIdentificador As String
    Dim CFecha As String
    Dim CRfc As String
    Dim CClaveEstacion As String
    Dim CCantidad As String
    Dim CImpuesto As String
    Dim CTasaOCuota As String
    Dim CImporte As String
    Dim CTipoCombustible As String
    Dim CFolioOperacion As String
    Dim CNombreCombustible As String
    Dim CValorUnitario As String
    Dim CVImporte As String

    ''' <summary>
    ''' Parses the file named by foundfile in a single pass; the fields it fills are read by other
    ''' members of Form1 after it returns.
    ''' </summary>
    Sub DATOSXMLI()
        Dim xlapp As Excel.Application = New Excel.Application
        Dim xlworkbook As Excel.Workbook = xlapp.Workbooks.Add
        Dim reader As XmlTextReader = Nothing
        ' The reader holds the file open until Close at the end of the method.
        reader = New XmlTextReader(foundfile)
        ' Whitespace-only nodes are not returned, so Read yields only the nodes that carry data or
        ' markup.
        reader.WhitespaceHandling = WhitespaceHandling.None
        ' With no resolver, external resources such as DTDs or entities are not fetched while the
        ' file is read.
        reader.XmlResolver = Nothing

        ' Only the accumulators and totals are reset here; the other fields are overwritten as
        ' their elements are found and keep the previous file's values when an element is absent.
        descripcion2 = ""
        contador = 0
        importeiva = 0.0
        importeIEPS = 0.0
        importeivaretenido = 0.0
        importeisrretenido = 0.0
        ISH = 0.0
        ' Assigning the Integer 0 to these String fields stores the text "0".
        TotalOtrasDeducciones = 0
        TotalImpuestosRetenidos = 0
        TotalGravado = 0
        TotalDeducciones = 0
        TotalPercepciones = 0
        TotalOtrosPagos = 0
        Do While (reader.Read())
            Select Case reader.NodeType
                Case XmlNodeType.Element
                    ' Each Name test below runs while the reader sits on an element start tag, so
                    ' MoveToAttribute looks only at that element's attributes.
                    If reader.Name = "cfdi:Comprobante" Then
                        reader.MoveToAttribute("LugarExpedicion")
                        If reader.MoveToAttribute("LugarExpedicion") = False Then
                            LugarExpedicion = ""
                        Else
                            LugarExpedicion = reader.Value
                        End If
                        ' Fallback pattern: MoveToAttribute returns False and leaves the reader
                        ' where it is when the attribute is missing, so after trying "fecha" then
                        ' "Fecha", Value holds whichever one the element has, and the capitalised
                        ' spelling wins when both exist.
                        reader.MoveToAttribute("fecha")
                        xmlfecha = reader.Value
                        reader.MoveToAttribute("Fecha")
                        xmlfecha = reader.Value
                        reader.MoveToAttribute("subTotal")
                        SUBtotal = reader.Value

                        reader.MoveToAttribute("SubTotal")
                        SUBtotal = reader.Value

                        ' Example: with no "descuento" but Descuento="12.50", the first block sets
                        ' "0" and the second overrides it with "12.50"; with neither attribute the
                        ' result stays "0".
                        reader.MoveToAttribute("descuento")
                        If reader.MoveToAttribute("descuento") = False Then
                            descuento = "0"
                        Else
                            descuento = reader.Value
                        End If
                        reader.MoveToAttribute("Descuento")
                        If reader.MoveToAttribute("Descuento") = False Then
                            descuento = descuento
                        Else
                            descuento = reader.Value
                        End If
                        reader.MoveToAttribute("total")
                        total = reader.Value
                        reader.MoveToAttribute("Total")
                        total = reader.Value
                        reader.MoveToAttribute("tipoDeComprobante")
                        tipoDeComprobante = reader.Value
                        reader.MoveToAttribute("TipoDeComprobante")
                        tipoDeComprobante = reader.Value
                        reader.MoveToAttribute("serie")
                        ' Optional attributes default to the empty string, and the capitalised
                        ' block below only replaces that default when its own attribute is
                        ' present.
                        If reader.MoveToAttribute("serie") = False Then
                            serie = ""
                        Else
                            serie = reader.Value
                        End If
                        reader.MoveToAttribute("Serie")
                        If reader.MoveToAttribute("Serie") = False Then
                            serie = serie
                        Else
                            serie = reader.Value
                        End If
                        reader.MoveToAttribute("folio")
                        If reader.MoveToAttribute("folio") = False Then
                            folio = ""
                        Else
                            folio = reader.Value
                        End If
                        reader.MoveToAttribute("Folio")
                        If reader.MoveToAttribute("Folio") = False Then
                            folio = folio
                        Else
                            folio = reader.Value
                        End If
                        reader.MoveToAttribute("sello")
                        If reader.MoveToAttribute("sello") = False Then
                            sello = ""
                        Else
                            sello = reader.Value
                        End If
                        reader.MoveToAttribute("Sello")
                        If reader.MoveToAttribute("Sello") = False Then
                            sello = sello
                        Else
                            sello = reader.Value
                        End If
                        reader.MoveToAttribute("noCertificado")
                        If reader.MoveToAttribute("noCertificado") = False Then
                            noCertificado = ""
                        Else
                            noCertificado = reader.Value
                        End If
                        reader.MoveToAttribute("NoCertificado")
                        If reader.MoveToAttribute("NoCertificado") = False Then
                            noCertificado = noCertificado
                        Else
                            noCertificado = reader.Value
                        End If
                        reader.MoveToAttribute("certificado")
                        certificado = reader.Value
                        reader.MoveToAttribute("Certificado")
                        certificado = reader.Value
                        ' Moneda, TipoCambio and NumCtaPago are looked up in a single spelling
                        ' only.
                        reader.MoveToAttribute("Moneda")
                        If reader.MoveToAttribute("Moneda") = False Then
                            moneda = ""
                        Else
                            moneda = reader.Value
                        End If
                        reader.MoveToAttribute("TipoCambio")
                        If reader.MoveToAttribute("TipoCambio") = False Then
                            tipocambio = ""
                        Else
                            tipocambio = reader.Value
                        End If
                        reader.MoveToAttribute("condicionesDePago")
                        If reader.MoveToAttribute("condicionesDePago") = False Then
                            conpago = ""
                        Else
                            conpago = reader.Value
                        End If
                        reader.MoveToAttribute("formaDePago")
                        If reader.MoveToAttribute("formaDePago") = False Then
                            forpago = ""
                        Else
                            forpago = reader.Value
                        End If
                        reader.MoveToAttribute("FormaPago")
                        If reader.MoveToAttribute("FormaPago") = False Then
                            forpago = forpago
                        Else
                            forpago = reader.Value
                        End If
                        reader.MoveToAttribute("metodoDePago")
                        If reader.MoveToAttribute("metodoDePago") = False Then
                            metpago = ""
                        Else
                            metpago = reader.Value
                        End If
                        reader.MoveToAttribute("MetodoPago")
                        If reader.MoveToAttribute("MetodoPago") = False Then
                            metpago = metpago
                        Else
                            metpago = reader.Value
                        End If
                        reader.MoveToAttribute("NumCtaPago")
                        If reader.MoveToAttribute("NumCtaPago") = False Then
                            numcta = ""
                        Else
                            numcta = reader.Value
                        End If

                    End If
                    ' Emisor clears sucursal, so a file without a following cfdi:ExpedidoEn ends
                    ' with an empty branch address.
                    If reader.Name = "cfdi:Emisor" Then

                        reader.MoveToAttribute("rfc")
                        rfcemisor = reader.Value
                        reader.MoveToAttribute("Rfc")
                        rfcemisor = reader.Value
                        ' Returning to the element before the next lookup means that when neither
                        ' name spelling exists, Value reads the element's empty value rather than
                        ' the RFC.
                        reader.MoveToElement()
                        reader.MoveToAttribute("nombre")
                        nombreemisor = Replace(reader.Value, ",", " ")
                        reader.MoveToAttribute("Nombre")
                        nombreemisor = Replace(reader.Value, ",", " ")
                        sucursal = ""
                    End If
                    ' Joins six address attributes with single spaces after removing CR and LF and
                    ' turning commas into spaces; for example calle "Av. Juarez, 10" with
                    ' noExterior "5" starts the text as "Av. Juarez  10 5". A missing attribute
                    ' still adds its separating space.
                    If reader.Name = "cfdi:ExpedidoEn" Then


                        reader.MoveToAttribute("calle")
                        sucursal = Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                        reader.MoveToElement()
                        reader.MoveToAttribute("noExterior")
                        sucursal = sucursal & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                        reader.MoveToElement()
                        reader.MoveToAttribute("colonia")
                        sucursal = sucursal & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                        reader.MoveToElement()
                        reader.MoveToAttribute("municipio")
                        sucursal = sucursal & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                        reader.MoveToElement()
                        reader.MoveToAttribute("estado")
                        sucursal = sucursal & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                        reader.MoveToElement()
                        reader.MoveToAttribute("codigoPostal")
                        sucursal = sucursal & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")


                    End If

                    ' Same two-spelling pattern as Emisor, with MoveToElement between the RFC and
                    ' the name lookups.
                    If reader.Name = "cfdi:Receptor" Then

                        reader.MoveToAttribute("rfc")
                        rfcreceptor = reader.Value
                        reader.MoveToAttribute("Rfc")
                        rfcreceptor = reader.Value
                        reader.MoveToElement()
                        reader.MoveToAttribute("nombre")
                        nombrereceptor = Replace(reader.Value, ",", " ")
                        reader.MoveToAttribute("Nombre")
                        nombrereceptor = Replace(reader.Value, ",", " ")
                    End If

                    ' Each concept becomes one row: quantity and description text, padded or cut
                    ' to 69 characters, then the unit value right-aligned in 11 and the amount
                    ' right-aligned in 13, for 93 characters in all.
                    If reader.Name = "cfdi:Concepto" Then
                        reader.MoveToAttribute("cantidad")
                        reader.MoveToAttribute("Cantidad")
                        ' Whichever quantity spelling exists is appended after a space; with
                        ' neither, the element's empty value leaves just the space.
                        descripcion = descripcion & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                        reader.MoveToAttribute("descripcion")
                        If reader.MoveToAttribute("descripcion") = False Then
                            descripcion = descripcion
                            descripcion2 = descripcion2
                        Else
                            ' The description is appended both to the current row and to the
                            ' running text in descripcion2; a file with both spellings gets both
                            ' appended.
                            descripcion = descripcion & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                            descripcion2 = descripcion2 & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                        End If
                        reader.MoveToAttribute("Descripcion")
                        If reader.MoveToAttribute("Descripcion") = False Then
                            descripcion = descripcion
                            descripcion2 = descripcion2
                        Else
                            descripcion = descripcion & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                            descripcion2 = descripcion2 & " " & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " ")
                        End If
                        reader.MoveToAttribute("valorUnitario")
                        reader.MoveToAttribute("ValorUnitario")
                        ' Example: row text " 2 Widget" is padded with spaces to 69 characters,
                        ' then unit value "150.00" becomes five spaces plus "150.00"; text longer
                        ' than 69 characters is cut off.
                        descripcion = Strings.Left(descripcion & StrDup(69, " "), 69) & Strings.Right(StrDup(11, " ") & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " "), 11)
                        reader.MoveToAttribute("importe")
                        reader.MoveToAttribute("Importe")
                        ' Example: amount "300.00" becomes seven spaces plus "300.00", filling the
                        ' last 13 columns of the row.
                        descripcion = descripcion & Strings.Right(StrDup(13, " ") & Replace(reader.Value.Replace(vbCr, "").Replace(vbLf, ""), ",", " "), 13)
                        ' Caps the index at 30, so with 35 concepts rows 31 to 35 all land in slot
                        ' 30 and only the last survives, while contador finishes at 31.
                        If contador > 30 Then
                            contador = 30
                        End If
                        CUERPO(contador) = descripcion
                        contador = contador + 1
                        ' Emptied so the next concept starts a fresh row.
                        descripcion = ""

                    End If

                    ' Retentions are matched by tax name or by code, and each match overwrites the
                    ' field, so the last retention of each kind in document order is kept.
                    If reader.Name = "cfdi:Retencion" Then
                        reader.MoveToAttribute("impuesto")
                        If reader.MoveToAttribute("impuesto") = True Then
                            impuesto = reader.Value
                            If (impuesto = "IVA") Or (impuesto = "002") Then
                                reader.MoveToAttribute("importe")
                                ' The implicit String-to-Double conversion throws
                                ' InvalidCastException if the value is not numeric.
                                importeivaretenido = reader.Value
                            End If
                            If (impuesto = "ISR") Or (impuesto = "001") Then
                                reader.MoveToAttribute("importe")
                                importeisrretenido = reader.Value
                            End If
                        End If
                        reader.MoveToAttribute("Impuesto")
                        If reader.MoveToAttribute("Impuesto") = True Then
                            impuesto = reader.Value
                            If (impuesto = "IVA") Or (impuesto = "002") Then
                                reader.MoveToAttribute("Importe")
                                importeivaretenido = reader.Value
                            End If
                            If (impuesto = "ISR") Or (impuesto = "001") Then
                                reader.MoveToAttribute("Importe")
                                importeisrretenido = reader.Value
                            End If
                        End If
                    End If

                    ' Accepts three spellings of the lodging tax name; Importe is only read when
                    ' one of them matches.
                    If reader.Name = "implocal:TrasladosLocales" Then
                        reader.MoveToAttribute("ImpLocTrasladado")
                        ITL = reader.Value
                        If (ITL = "IMPUESTO SOBRE HOSPEDAJE") Then
                            reader.MoveToAttribute("Importe")
                            ISH = reader.Value
                        End If
                        If (ITL = "ISH") Then
                            reader.MoveToAttribute("Importe")
                            ISH = reader.Value
                        End If
                        If (ITL = "I.S.H") Then
                            reader.MoveToAttribute("Importe")
                            ISH = reader.Value
                        End If
                    End If

                    ' Depth counts ancestor elements from the root at 0, so only Traslado elements
                    ' exactly three levels down are summed and Traslado elements at any other
                    ' depth are ignored.
                    If reader.Name = "cfdi:Traslado" And reader.Depth = 3 Then
                        'ES IVA
                        reader.MoveToAttribute("impuesto")
                        impuesto = reader.Value
                        If (impuesto = "IVA") Or (impuesto = "002") Then
                            reader.MoveToAttribute("importe")
                            ' Double plus String converts the attribute to Double and adds, so two
                            ' lines of "16.00" and "8.00" leave importeiva at 24.
                            importeiva = importeiva + reader.Value
                        End If
                        If (impuesto = "IEPS") Or (impuesto = "003") Then
                            reader.MoveToAttribute("importe")
                            importeIEPS = importeIEPS + reader.Value
                        End If
                        reader.MoveToAttribute("Impuesto")
                        impuesto = reader.Value
                        ' An exempt line has no Importe, and the reader would stay on Impuesto.
                        If (impuesto = "IVA") Or (impuesto = "002") Then
                            reader.MoveToAttribute("Importe")
                            If reader.MoveToAttribute("Importe") = True Then
                                importeiva = importeiva + reader.Value
                            End If
                        End If
                        If (impuesto = "IEPS") Or (impuesto = "003") Then
                            reader.MoveToAttribute("Importe")
                            If reader.MoveToAttribute("Importe") = True Then
                                importeIEPS = importeIEPS + reader.Value
                            End If
                        End If

                    End If

                    ' Payment data is overwritten for each pago10:Pago, so with several payments
                    ' the last one's values remain.
                    If reader.Name = "pago10:Pago" Then
                        reader.MoveToAttribute("Monto")
                        If reader.MoveToAttribute("Monto") = True Then
                            Monto = reader.Value
                        End If
                        reader.MoveToAttribute("MonedaP")
                        If reader.MoveToAttribute("MonedaP") = True Then
                            MonedaP = reader.Value
                        End If
                        reader.MoveToAttribute("FormaDePagoP")
                        If reader.MoveToAttribute("FormaDePagoP") = True Then
                            FormaDePagoP = reader.Value
                        End If
                        reader.MoveToAttribute("FechaPago")
                        If reader.MoveToAttribute("FechaPago") = True Then
                            FechaPago = reader.Value
                        End If
                    End If
                    ' Each related document overwrites the previous one's values; an attribute
                    ' that is absent leaves the field as it was.
                    If reader.Name = "pago10:DoctoRelacionado" Then
                        reader.MoveToAttribute("ImpSaldoInsoluto")
                        If reader.MoveToAttribute("ImpSaldoInsoluto") = True Then
                            ImpSaldoInsoluto = reader.Value
                        End If
                        reader.MoveToAttribute("ImpPagado")
                        If reader.MoveToAttribute("ImpPagado") = True Then
                            ImpPagado = reader.Value
                        End If
                        reader.MoveToAttribute("ImpSaldoAnt")
                        If reader.MoveToAttribute("ImpSaldoAnt") = True Then
                            ImpSaldoAnt = reader.Value
                        End If
                        reader.MoveToAttribute("NumParcialidad")
                        If reader.MoveToAttribute("NumParcialidad") = True Then
                            NumParcialidad = reader.Value
                        End If
                        reader.MoveToAttribute("MetodoDePagoDR")
                        If reader.MoveToAttribute("MetodoDePagoDR") = True Then
                            MetodoDePagoDR = reader.Value
                        End If
                        reader.MoveToAttribute("MonedaDR")
                        If reader.MoveToAttribute("MonedaDR") = True Then
                            MonedaDR = reader.Value
                        End If
                        reader.MoveToAttribute("IdDocumento")
                        If reader.MoveToAttribute("IdDocumento") = True Then
                            IdDocumento = reader.Value
                        End If
                    End If

                    ' Payment totals replace the values taken from the Comprobante and the
                    ' Traslado sum: the IVA base goes to SUBtotal, the IVA amount to importeiva,
                    ' and the total of all payments to total.
                    If reader.Name = "pago20:Totales" Then
                        reader.MoveToAttribute("TotalRetencionesIVA")
                        If reader.MoveToAttribute("TotalRetencionesIVA") = True Then
                            importeivaretenido = reader.Value
                        End If
                        reader.MoveToAttribute("TotalRetencionesISR")
                        If reader.MoveToAttribute("TotalRetencionesISR") = True Then
                            importeisrretenido = reader.Value
                        End If
                        reader.MoveToAttribute("TotalTrasladosBaseIVA16")
                        If reader.MoveToAttribute("TotalTrasladosBaseIVA16") = True Then
                            SUBtotal = reader.Value
                        End If
                        reader.MoveToAttribute("TotalTrasladosImpuestoIVA16")
                        If reader.MoveToAttribute("TotalTrasladosImpuestoIVA16") = True Then
                            importeiva = reader.Value
                        End If

                        reader.MoveToAttribute("MontoTotalPagos")
                        If reader.MoveToAttribute("MontoTotalPagos") = True Then
                            total = reader.Value
                        End If
                    End If
                    ' Unlike pago10:Pago, this also copies the currency, payment form and exchange
                    ' rate into moneda, forpago and tipocambio, replacing the Comprobante values.
                    If reader.Name = "pago20:Pago" Then
                        reader.MoveToAttribute("Monto")
                        If reader.MoveToAttribute("Monto") = True Then
                            Monto = reader.Value
                        End If
                        reader.MoveToAttribute("MonedaP")
                        If reader.MoveToAttribute("MonedaP") = True Then
                            MonedaP = reader.Value
                            moneda = reader.Value
                        End If
                        reader.MoveToAttribute("FormaDePagoP")
                        If reader.MoveToAttribute("FormaDePagoP") = True Then
                            FormaDePagoP = reader.Value
                            forpago = reader.Value
                        End If
                        reader.MoveToAttribute("FechaPago")
                        If reader.MoveToAttribute("FechaPago") = True Then
                            FechaPago = reader.Value
                        End If
                        reader.MoveToAttribute("TipoCambioP")
                        If reader.MoveToAttribute("TipoCambioP") = True Then
                            tipocambio = reader.Value
                        End If
                    End If
                    ' Same fields and overwrite rule as pago10:DoctoRelacionado.
                    If reader.Name = "pago20:DoctoRelacionado" Then
                        reader.MoveToAttribute("ImpSaldoInsoluto")
                        If reader.MoveToAttribute("ImpSaldoInsoluto") = True Then
                            ImpSaldoInsoluto = reader.Value
                        End If
                        reader.MoveToAttribute("ImpPagado")
                        If reader.MoveToAttribute("ImpPagado") = True Then
                            ImpPagado = reader.Value
                        End If
                        reader.MoveToAttribute("ImpSaldoAnt")
                        If reader.MoveToAttribute("ImpSaldoAnt") = True Then
                            ImpSaldoAnt = reader.Value
                        End If
                        reader.MoveToAttribute("NumParcialidad")
                        If reader.MoveToAttribute("NumParcialidad") = True Then
                            NumParcialidad = reader.Value
                        End If
                        reader.MoveToAttribute("MetodoDePagoDR")
                        If reader.MoveToAttribute("MetodoDePagoDR") = True Then
                            MetodoDePagoDR = reader.Value
                        End If
                        reader.MoveToAttribute("MonedaDR")
                        If reader.MoveToAttribute("MonedaDR") = True Then
                            MonedaDR = reader.Value
                        End If
                        reader.MoveToAttribute("IdDocumento")
                        If reader.MoveToAttribute("IdDocumento") = True Then
                            IdDocumento = reader.Value
                        End If
                    End If

                    ' FechaPago is shared with the payment elements, so whichever of them comes
                    ' last in the file sets it.
                    If reader.Name = "nomina12:Nomina" Then
                        reader.MoveToAttribute("FechaFinalPago")
                        If reader.MoveToAttribute("FechaFinalPago") = True Then
                            FechaFinalPago = reader.Value
                        End If
                        reader.MoveToAttribute("FechaInicialPago")
                        If reader.MoveToAttribute("FechaInicialPago") = True Then
                            FechaInicialPago = reader.Value
                        End If
                        reader.MoveToAttribute("FechaPago")
                        If reader.MoveToAttribute("FechaPago") = True Then
                            FechaPago = reader.Value
                        End If
                        reader.MoveToAttribute("NumDiasPagados")
                        If reader.MoveToAttribute("NumDiasPagados") = True Then
                            NumDiasPagados = reader.Value
                        End If
                        reader.MoveToAttribute("TotalOtrosPagos")
                        If reader.MoveToAttribute("TotalOtrosPagos") = True Then
                            TotalOtrosPagos = reader.Value
                        Else
                            ' A missing payroll total is stored as "0" so the field always holds a
                            ' number once the element has been seen.
                            TotalOtrosPagos = 0
                        End If
                        reader.MoveToAttribute("TotalPercepciones")
                        If reader.MoveToAttribute("TotalPercepciones") = True Then
                            TotalPercepciones = reader.Value
                        Else
                            TotalPercepciones = 0
                        End If
                        reader.MoveToAttribute("TotalDeducciones")
                        If reader.MoveToAttribute("TotalDeducciones") = True Then
                            TotalDeducciones = reader.Value

                        Else
                            TotalDeducciones = 0
                        End If
                    End If
                    ' The exempt and taxed totals default to 0 when absent; TotalGravado then
                    ' holds the Integer 0 rather than a string.
                    If reader.Name = "nomina12:Percepciones" Then
                        reader.MoveToAttribute("TotalExento")
                        If reader.MoveToAttribute("TotalExento") = True Then
                            TotalExento = reader.Value

                        Else
                            TotalExento = 0
                        End If
                        reader.MoveToAttribute("TotalGravado")
                        If reader.MoveToAttribute("TotalGravado") = True Then
                            TotalGravado = reader.Value

                        Else
                            TotalGravado = 0
                        End If
                    End If
                    ' The withheld tax and other deduction totals default to 0 when absent, as
                    ' with the other payroll totals.
                    If reader.Name = "nomina12:Deducciones" Then
                        reader.MoveToAttribute("TotalImpuestosRetenidos")
                        If reader.MoveToAttribute("TotalImpuestosRetenidos") = True Then
                            TotalImpuestosRetenidos = reader.Value

                        Else
                            TotalImpuestosRetenidos = 0
                        End If

                        reader.MoveToAttribute("TotalOtrasDeducciones")
                        If reader.MoveToAttribute("TotalOtrasDeducciones") = True Then
                            TotalOtrasDeducciones = reader.Value

                        Else
                            TotalOtrasDeducciones = 0
                        End If

                    End If
                    ' Marks the file as containing fuel concepts; each such element overwrites the
                    ' C-prefixed fields, so the last one in the file is kept.
                    If reader.Name = "ecc12:ConceptoEstadoDeCuentaCombustible" Then
                        COMBUSTIBLE = True
                        reader.MoveToAttribute("Identificador")
                        If reader.MoveToAttribute("Identificador") = True Then
                            CIdentificador = reader.Value

                        End If
                        reader.MoveToAttribute("Fecha")
                        If reader.MoveToAttribute("Fecha") = True Then
                            CFecha = reader.Value

                        End If
                        reader.MoveToAttribute("Rfc")
                        If reader.MoveToAttribute("Rfc") = True Then
                            CRfc = reader.Value

                        End If
                        reader.MoveToAttribute("ClaveEstacion")
                        If reader.MoveToAttribute("ClaveEstacion") = True Then
                            CClaveEstacion = reader.Value

                        End If
                        reader.MoveToAttribute("Cantidad")
                        If reader.MoveToAttribute("Cantidad") = True Then
                            CCantidad = reader.Value

                        End If

                    End If

                    ' UUID and FechaTimbrado are read without a presence check, while both seal
                    ' values use the two-spelling pattern with an empty default.
                    If reader.Name = "tfd:TimbreFiscalDigital" Then
                        reader.MoveToAttribute("UUID")
                        uuid = reader.Value

                        reader.MoveToAttribute("FechaTimbrado")
                        FechaTimbrado = reader.Value
                        reader.MoveToAttribute("selloCFD")
                        If reader.MoveToAttribute("selloCFD") = False Then
                            selloCFD = ""
                        Else
                            selloCFD = reader.Value
                        End If

                        reader.MoveToAttribute("SelloCFD")
                        If reader.MoveToAttribute("SelloCFD") = False Then
                            selloCFD = selloCFD
                        Else
                            selloCFD = reader.Value
                        End If
                        reader.MoveToAttribute("selloSAT")
                        If reader.MoveToAttribute("selloSAT") = False Then
                            selloSAT = ""
                        Else
                            selloSAT = reader.Value
                        End If


                        reader.MoveToAttribute("SelloSAT")
                        If reader.MoveToAttribute("SelloSAT") = False Then
                            selloSAT = selloSAT
                        Else
                            selloSAT = reader.Value
                        End If
                        reader.MoveToAttribute("Version")

                        Version = reader.Value


                    End If
                    ' Fuel-line taxes keep only the last ecc12:Traslado found, with each attribute
                    ' updated only when present.
                    If reader.Name = "ecc12:Traslado" Then

                        reader.MoveToAttribute("Impuesto")
                        If reader.MoveToAttribute("Impuesto") = True Then
                            CImpuesto = reader.Value

                        End If
                        reader.MoveToAttribute("TasaOCuota")
                        If reader.MoveToAttribute("TasaOCuota") = True Then
                            CTasaOCuota = reader.Value

                        End If
                        reader.MoveToAttribute("Importe")
                        If reader.MoveToAttribute("Importe") = True Then
                            CImporte = reader.Value

                        End If

                    End If

                ' All non-element node types are deliberately ignored, because every value comes
                ' from start-tag attributes.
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
        Loop
        ' Closing the reader releases the file.
        reader.Close()
        ' Ends the Excel application that was started on entry.
        xlapp.Quit()
    End Sub

End Class
