<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Rename gives each XML the name "emisor receptor uuid", and a PDF and a cancellation PDF that
''' share its base name follow it.
''' </summary>
Public Class RenameTests
    <Fact>
    Sub RenamesEachXmlWithItsPdfAndCancellationByRfcsAndUuid()
        Dim dir = NewFolder()
        File.WriteAllText(Path.Combine(dir, "00.xml"), Xml("AB12CD34-0000-4000-8000-00000000000A", "I", "PUE", "100.00", "16.00", "116.00"))
        File.WriteAllText(Path.Combine(dir, "00.pdf"), "pdf")
        File.WriteAllText(Path.Combine(dir, "00cancelacion.pdf"), "acuse")
        ' The second invoice has another emisor and no PDFs, so only its XML is renamed; the
        ' receptor is fixed by Xml.
        File.WriteAllText(Path.Combine(dir, "01.xml"), Xml("AB12CD34-0000-4000-8000-00000000000B", "E", "PPD", "50.00", "8.00", "58.00", "CCC010101CCC"))

        FormOn(dir).Rename()

        ' The names are sorted ordinally because Directory.GetFiles has no set order.
        Dim names = Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
        Assert.Equal({"AAA010101AAA BBB010101BBB AB12CD34-0000-4000-8000-00000000000A.pdf",
                      "AAA010101AAA BBB010101BBB AB12CD34-0000-4000-8000-00000000000A.xml",
                      "AAA010101AAA BBB010101BBB AB12CD34-0000-4000-8000-00000000000Acancelacion.pdf",
                      "CCC010101CCC BBB010101BBB AB12CD34-0000-4000-8000-00000000000B.xml"}, names)
    End Sub
End Class
