Imports ClosedXML.Excel

''' <summary>
''' Each test writes invoices into a fresh folder, runs hoja through Report, and reads the saved
''' workbook and CSV by fixed row and column numbers, so a moved column in the report breaks these
''' tests.
''' </summary>
Public Class HojaTests
    ''' <summary>
    ''' The UUIDs differ only in the last digit, so each invoice's row can be found by its exact
    ''' text in column A.
    ''' </summary>
    Const U1 = "AB12CD34-0000-4000-8000-000000000001"
    Const U2 = "AB12CD34-0000-4000-8000-000000000002"
    Const U3 = "AB12CD34-0000-4000-8000-000000000003"
    Const U4 = "AB12CD34-0000-4000-8000-000000000004"

    ''' <summary>Runs hoja on the folder and opens the workbook it saved.</summary>
    Private Shared Function Report(dir As String) As XLWorkbook
        FormOn(dir).hoja()
        ' The expected name joins RFCCONT with "2024-05", the month of every fixture's Fecha.
        Return New XLWorkbook(Path.Combine(dir, "BBB010101BBB Recibidas 2024-05.xlsx"))
    End Function

    Private Shared Function RowOf(book As XLWorkbook, sheet As String, uuid As String) As IXLRow
        ' Only used cells of column A are searched for an exact match, so the "UUID" header cannot
        ' match, and Nothing comes back when the invoice is not on that sheet; the routing test
        ' relies on this.
        Dim cell = book.Worksheet(sheet).Column(1).CellsUsed().FirstOrDefault(Function(c) c.GetString() = uuid)
        Return If(cell Is Nothing, Nothing, cell.WorksheetRow())
    End Function

    <Fact>
    Sub BuildsTheWorkbookAndTheCsvFromTheFolder()
        Dim dir = NewFolder()
        File.WriteAllText(Path.Combine(dir, "a.xml"), Xml(U1, "I", "PUE", "100.00", "16.00", "116.00"))

        Using book = Report(dir)
            ' Combustible is created even when no invoice has a fuel statement.
            Assert.Equal({"TODOS", "PUE Y PAGO", "PUE", "PPD", "PAGO", "COMPLEMENTO DE PAGO", "NOMINAS", "Combustible"},
                         book.Worksheets.Select(Function(w) w.Name).ToArray())
            Dim todos = book.Worksheet("TODOS")
            Assert.Equal("UUID", todos.Cell(1, 1).GetString())
            ' Data starts at row 4; with one invoice, row 5 stays blank and the totals sit on row
            ' 6.
            Assert.Equal(U1, todos.Cell(4, 1).GetString())
            Assert.Equal("AAA010101AAA", todos.Cell(4, 6).GetString())
            Assert.Equal("BBB010101BBB", todos.Cell(4, 9).GetString())
            Assert.Equal(100.0, todos.Cell(4, 12).GetDouble())
            ' The concept's own Traslado is not added to the invoice's IVA.
            Assert.Equal(16.0, todos.Cell(4, 14).GetDouble())
            Assert.Equal(116.0, todos.Cell(4, 19).GetDouble())
            Assert.Equal("TOTALES", todos.Cell(6, 11).GetString())
            ' The sum starts at row 2, so it covers the header rows too; with 116 in S4 it
            ' evaluates to 116.
            Assert.Equal("SUM(S2:S4)", todos.Cell(6, 19).FormulaA1)
            Assert.Equal(116.0, todos.Cell(6, 19).GetDouble())
        End Using
        Dim csv = File.ReadAllLines(Path.Combine(dir, "BBB010101BBB RecibidasHoja de Datos.CSV"))
        Assert.Equal("UUID,FOLIO,FECHA,TIPO CFDI,ESTADO,RFC EMISOR,NOMBRE EMISOR,SUCURSAL,RFC RECEPTOR,NOMBRE RECEPTOR,DESCRIPCION,SUBTOTAL,IVA,IEPS,IVA RETENIDO,ISR RETENIDO,ISH/IMPLOC,TOTAL,FormaDePago,Método de pago,Moneda,Tipo de Cambio", csv(1))
        ' Serie and Folio are joined by a space ("A 1"), Descripcion gets a leading space,
        ' subtotal and total keep their text "100.00", and IVA is written as the number 16.
        Assert.Equal(U1 & ",A 1,2024-05-10T10:00:00,I,VIGENTE,AAA010101AAA,EMISOR SA,,BBB010101BBB,RECEPTOR SA, SERVICIO,100.00,16,0,0,0,0,116.00,03,PUE,MXN,", csv(2))
    End Sub

    <Fact>
    Sub TaxAmountsKeepTheirCentsAndSignAndAnExemptLineAddsNothing()
        Dim dir = NewFolder()
        ' The local-tax complement carries a 30.00 ISH, which the test expects in sheet column 18
        ' and in the CSV's ISH/IMPLOC field.
        Dim ish = "<implocal:ImpuestosLocales xmlns:implocal=""http://www.sat.gob.mx/implocal"" version=""1.0"" TotaldeRetenciones=""0.00"" TotaldeTraslados=""30.00""><implocal:TrasladosLocales ImpLocTrasladado=""ISH"" TasadeTraslado=""3.00"" Importe=""30.00""/></implocal:ImpuestosLocales>"
        ' String.Replace changes every occurrence, so an exempt Traslado with no Importe is added
        ' both in the Concepto and at invoice level.
        File.WriteAllText(Path.Combine(dir, "a.xml"), Xml(U1, "I", "PUE", "771604.88", "123456.78", "895091.66", extra:=ish) _
            .Replace("Importe=""123456.78""/>", "Importe=""123456.78""/><cfdi:Traslado Base=""10.00"" Impuesto=""002"" TipoFactor=""Exento""/>"))

        Using book = Report(dir)
            Dim row = RowOf(book, "TODOS", U1)
            ' 123456.78 shows that the cents are not rounded away and that the exempt line adds
            ' nothing to IVA.
            Assert.Equal({123456.78, 30.0}, {row.Cell(14).GetDouble(), row.Cell(18).GetDouble()})
        End Using
        Dim csv = File.ReadAllLines(Path.Combine(dir, "BBB010101BBB RecibidasHoja de Datos.CSV"))
        Assert.EndsWith(", SERVICIO,771604.88,123456.78,0,0,0,30,895091.66,03,PUE,MXN,", csv(2))
    End Sub

    <Fact>
    Sub EgresoAmountsAreNegatedOnTheSheetsAndSignedInTheCsv()
        Dim dir = NewFolder()
        File.WriteAllText(Path.Combine(dir, "a.xml"), Xml(U1, "E", "PUE", "50.00", "8.00", "58.00"))

        Using book = Report(dir)
            Dim row = RowOf(book, "TODOS", U1)
            Assert.Equal({-50.0, -8.0, -58.0}, {row.Cell(12).GetDouble(), row.Cell(14).GetDouble(), row.Cell(19).GetDouble()})
        End Using
        Dim csv = File.ReadAllLines(Path.Combine(dir, "BBB010101BBB RecibidasHoja de Datos.CSV"))
        ' The minus is put in front of every amount field, so zero taxes print as "-0", while
        ' subtotal and total keep their text form, as in "-50.00".
        Assert.EndsWith(", SERVICIO,-50.00,-8,-0,-0,-0,-0,-58.00,03,PUE,MXN,", csv(2))
    End Sub

    <Fact>
    Sub RoutesEachInvoiceToTheSheetsOfItsTypeAndPaymentMethod()
        Dim dir = NewFolder()
        File.WriteAllText(Path.Combine(dir, "pue.xml"), Xml(U1, "I", "PUE", "100.00", "16.00", "116.00"))
        File.WriteAllText(Path.Combine(dir, "ppd.xml"), Xml(U2, "I", "PPD", "200.00", "32.00", "232.00"))
        ' The payment has metodo "", zero subtotal and total, and no taxes; its DoctoRelacionado
        ' points at U2, the PPD invoice.
        File.WriteAllText(Path.Combine(dir, "pago.xml"), Xml(U3, "P", "", "0", "", "0", extra:=
            "<pago20:Pagos xmlns:pago20=""http://www.sat.gob.mx/Pagos20"" Version=""2.0""><pago20:Totales MontoTotalPagos=""232.00"" TotalTrasladosBaseIVA16=""200.00"" TotalTrasladosImpuestoIVA16=""32.00""/>" &
            "<pago20:Pago FechaPago=""2024-05-20T12:00:00"" FormaDePagoP=""03"" MonedaP=""MXN"" Monto=""232.00"">" &
            "<pago20:DoctoRelacionado IdDocumento=""" & U2 & """ MonedaDR=""MXN"" NumParcialidad=""1"" ImpSaldoAnt=""232.00"" ImpPagado=""200.00"" ImpSaldoInsoluto=""32.00""/></pago20:Pago></pago20:Pagos>"))
        File.WriteAllText(Path.Combine(dir, "nomina.xml"), Xml(U4, "N", "PUE", "5000.00", "", "4400.00", extra:=
            "<nomina12:Nomina xmlns:nomina12=""http://www.sat.gob.mx/nomina12"" Version=""1.2"" FechaPago=""2024-05-15"" FechaInicialPago=""2024-05-01"" FechaFinalPago=""2024-05-15"" NumDiasPagados=""15"" TotalPercepciones=""5000.00"" TotalDeducciones=""600.00"" TotalOtrosPagos=""10.00"">" &
            "<nomina12:Percepciones TotalGravado=""4500.00"" TotalExento=""500.00""/><nomina12:Deducciones TotalOtrasDeducciones=""100.00"" TotalImpuestosRetenidos=""500.00""/></nomina12:Nomina>"))

        Using book = Report(dir)
            Dim sheets = {"TODOS", "PUE Y PAGO", "PUE", "PPD", "PAGO", "COMPLEMENTO DE PAGO", "NOMINAS"}
            ' Lists, in the order of sheets, every sheet on which RowOf finds the uuid.
            Dim present = Function(uuid As String) sheets.Where(Function(s) RowOf(book, s, uuid) IsNot Nothing).ToArray()
            Assert.Equal({"TODOS", "PUE Y PAGO", "PUE"}, present(U1))
            Assert.Equal({"TODOS", "PPD"}, present(U2))
            ' The payment joins PUE invoices on PUE Y PAGO, while the nómina gets only NOMINAS
            ' even though its metodo is PUE.
            Assert.Equal({"TODOS", "PUE Y PAGO", "PAGO", "COMPLEMENTO DE PAGO"}, present(U3))
            Assert.Equal({"TODOS", "NOMINAS"}, present(U4))

            Dim pago = RowOf(book, "COMPLEMENTO DE PAGO", U3)
            ' Column 12 takes MontoTotalPagos, column 14 the IVA 16 base and column 15 its tax,
            ' all from the Pagos Totales and not from the Comprobante's zero amounts.
            Assert.Equal({232.0, 200.0, 32.0}, {pago.Cell(12).GetDouble(), pago.Cell(14).GetDouble(), pago.Cell(15).GetDouble()})
            Assert.Equal(U2, pago.Cell(21).GetString())
            Assert.Equal("2024-05-20T12:00:00", pago.Cell(17).GetString())
            ' On PAGO the total column also shows 232 from the Pagos complement, even though the
            ' Comprobante's Total is 0.
            Assert.Equal(232.0, RowOf(book, "PAGO", U3).Cell(19).GetDouble())
            Dim nomina = RowOf(book, "NOMINAS", U4)
            ' Columns 12 to 19 hold, in order: TotalPercepciones, TotalOtrosPagos,
            ' TotalDeducciones, TotalImpuestosRetenidos, TotalGravado, TotalExento,
            ' TotalOtrasDeducciones and the Comprobante Total.
            Assert.Equal({5000.0, 10.0, 600.0, 500.0, 4500.0, 500.0, 100.0, 4400.0},
                         Enumerable.Range(12, 8).Select(Function(c) nomina.Cell(c).GetDouble()).ToArray())
        End Using
    End Sub

    <Fact>
    Sub ACancellationPdfBesideTheXmlMarksItsRowCancelled()
        Dim dir = NewFolder()
        File.WriteAllText(Path.Combine(dir, "a.xml"), Xml(U1, "I", "PUE", "100.00", "16.00", "116.00"))
        ' The acknowledgment is matched to a.xml by its name, the XML's base name plus
        ' "cancelacion.pdf"; its content is not used, and b.xml has no such file, so it stays
        ' VIGENTE.
        File.WriteAllText(Path.Combine(dir, "acancelacion.pdf"), "acuse")
        File.WriteAllText(Path.Combine(dir, "b.xml"), Xml(U2, "I", "PUE", "100.00", "16.00", "116.00"))

        Using book = Report(dir)
            Assert.Equal("CANCELADO", RowOf(book, "TODOS", U1).Cell(5).GetString())
            Assert.Equal("VIGENTE", RowOf(book, "TODOS", U2).Cell(5).GetString())
        End Using
    End Sub

    <Fact>
    Sub AFuelStatementFillsOneCombustibleRowPerTaxLine()
        ' {0} fills both Identificador and FolioOperacion ("F5001"), {1} the Cantidad, {2} the
        ' Importe and {3} the IVA of each line.
        Dim concepto = "<ecc12:ConceptoEstadoDeCuentaCombustible Identificador=""{0}"" Fecha=""2024-05-02T08:00:00"" Rfc=""GAS010101AAA"" ClaveEstacion=""E1"" Cantidad=""{1}"" TipoCombustible=""1"" NombreCombustible=""Magna"" FolioOperacion=""F{0}"" ValorUnitario=""20.00"" Importe=""{2}"">" &
            "<ecc12:Traslados><ecc12:Traslado Impuesto=""IVA"" TasaOCuota=""0.160000"" Importe=""{3}""/></ecc12:Traslados></ecc12:ConceptoEstadoDeCuentaCombustible>"
        Dim dir = NewFolder()
        ' The two lines add up to the invoice amounts: 50.00 + 30.00 = 80.00 subtotal and 8.00 +
        ' 4.80 = 12.80 IVA.
        File.WriteAllText(Path.Combine(dir, "a.xml"), Xml(U1, "I", "PUE", "80.00", "12.80", "92.80", extra:=
            "<ecc12:EstadoDeCuentaCombustible xmlns:ecc12=""http://www.sat.gob.mx/EstadoDeCuentaCombustible12"" Version=""1.2""><ecc12:Conceptos>" &
            String.Format(concepto, 5001, "2.5", "50.00", "8.00") & String.Format(concepto, 5002, "1.5", "30.00", "4.80") &
            "</ecc12:Conceptos></ecc12:EstadoDeCuentaCombustible>"))
        ' The folder lists its files in no set order: the ordinary invoice takes a name listed after the fuel statement.
        Dim n = 0
        ' Each try writes n.xml and keeps it only if the listing puts it last; otherwise it is
        ' deleted and the next number is tried. This ensures that the assertion that U2 has no
        ' Combustible row checks an invoice read after the fuel statement.
        Do
            n += 1
            File.WriteAllText(Path.Combine(dir, n & ".xml"), Xml(U2, "I", "PUE", "100.00", "16.00", "116.00"))
            If Path.GetFileName(Directory.GetFiles(dir).Last()) = n & ".xml" Then Exit Do
            File.Delete(Path.Combine(dir, n & ".xml"))
        Loop

        Using book = Report(dir)
            Dim fuel = book.Worksheet("Combustible")
            Assert.Equal(U1, fuel.Cell(4, 1).GetString())
            ' Row 4 is the first fuel line, and GetString drops trailing zeros, so "20.00" reads
            ' "20" and "8.00" reads "8".
            Assert.Equal({"5001", "2.5", "1", "F5001", "Magna", "20", "50", "IVA", "8"},
                         {12, 16, 17, 18, 19, 20, 21, 22, 24}.Select(Function(c) fuel.Cell(4, c).GetString()).ToArray())
            Assert.Equal({"5002", "1.5", "30", "4.8"}, {12, 16, 21, 24}.Select(Function(c) fuel.Cell(5, c).GetString()).ToArray())
            Assert.Null(RowOf(book, "Combustible", U2))
            ' Two fuel rows at 4 and 5, then a blank row 6, put the totals on row 7; 8 + 4.8 is
            ' compared to 6 decimals because the sum is a double.
            Assert.Equal("TOTALES", fuel.Cell(7, 11).GetString())
            Assert.Equal(12.8, fuel.Cell(7, 24).GetDouble(), 6)
        End Using
    End Sub
End Class
