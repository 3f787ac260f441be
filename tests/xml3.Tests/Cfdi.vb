''' <summary>Writes small CFDI 4.0 files and runs the form's jobs on a folder of them.</summary>
Module Cfdi
    ''' <summary>An invoice; iva "" leaves out the taxes, extra goes into the Complemento before the stamp.</summary>
    Function Xml(uuid As String, tipo As String, metodo As String, subtotal As String, iva As String, total As String,
                 Optional emisor As String = "AAA010101AAA", Optional extra As String = "") As String
        ' The same Impuestos block is placed both inside the Concepto and at invoice level, so a
        ' reader that added up every Traslado would report twice the iva; HojaTests checks that
        ' the IVA column holds it once.
        Dim traslado = If(iva = "", "", "<cfdi:Impuestos><cfdi:Traslados><cfdi:Traslado Impuesto=""002"" Importe=""" & iva & """/></cfdi:Traslados></cfdi:Impuestos>")
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" &
            "<cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/4"" Version=""4.0"" Serie=""A"" Folio=""1"" Fecha=""2024-05-10T10:00:00"" SubTotal=""" & subtotal & """ Total=""" & total & """ TipoDeComprobante=""" & tipo & """ MetodoPago=""" & metodo & """ FormaPago=""03"" Moneda=""MXN"">" &
            "<cfdi:Emisor Rfc=""" & emisor & """ Nombre=""EMISOR SA""/><cfdi:Receptor Rfc=""BBB010101BBB"" Nombre=""RECEPTOR SA""/>" &
            "<cfdi:Conceptos><cfdi:Concepto Cantidad=""1"" Descripcion=""SERVICIO"" ValorUnitario=""" & subtotal & """ Importe=""" & subtotal & """>" & traslado & "</cfdi:Concepto></cfdi:Conceptos>" &
            traslado & "<cfdi:Complemento>" & extra &
            "<tfd:TimbreFiscalDigital xmlns:tfd=""http://www.sat.gob.mx/TimbreFiscalDigital"" Version=""1.1"" UUID=""" & uuid & """ FechaTimbrado=""2024-05-10T10:05:00""/>" &
            "</cfdi:Complemento></cfdi:Comprobante>"
    End Function

    Function NewFolder() As String
        ' The "N" format gives 32 hex digits with no dashes, so each call makes a new, empty
        ' folder under the temp path, and tests cannot see each other's files.
        Dim dir = Path.Combine(Path.GetTempPath(), "xml3-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>A form whose chosen folder is dir, as bajar leaves it.</summary>
    Function FormOn(dir As String) As xml3.Form1
        Dim form As New xml3.Form1()
        ' Both values set here are what the form's jobs read: myStream is the folder they scan,
        ' and RFCCONT is the prefix of the output file names the tests open, such as "BBB010101BBB
        ' Recibidas 2024-05.xlsx".
        SetField(form, "myStream", dir)
        SetField(form, "RFCCONT", "BBB010101BBB Recibidas")
        Return form
    End Function

    Sub SetField(form As xml3.Form1, name As String, value As Object)
        ' The name must match a private instance field of Form1 exactly; otherwise GetField
        ' returns Nothing and the SetValue call throws a NullReferenceException.
        GetType(xml3.Form1).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(form, value)
    End Sub
End Module
