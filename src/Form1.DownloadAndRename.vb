Imports System.Net
Imports System.Runtime.InteropServices

Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Diagnostics

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' RENOMBRAR builds the new base name "&lt;rfcemisor&gt; &lt;rfcreceptor&gt; &lt;uuid&gt;" from
    ''' these three fields. Rename calls DATOSXMLI just before each RENOMBRAR.
    ''' </summary>
    Dim rfcreceptor As String
    Dim uuid As String
    Dim rfcemisor As String
    ''' <summary>
    ''' Rename's For Each uses this as its loop variable, so RENOMBRAR sees the current XML path and
    ''' derives the .pdf and cancelacion.pdf names from it.
    ''' </summary>
    Dim foundfile As String
    ''' <summary>
    ''' Each RENOMBRAR call resets this to VIGENTE. It becomes CANCELADO only after a matching
    ''' cancellation PDF has been renamed.
    ''' </summary>
    Dim ESTADO As String
    ''' <summary>
    ''' Holds the label text from its 17th character on, followed by " Emitidas" or " Recibidas".
    ''' </summary>
    Dim RFCCONT As String
    ''' <summary>
    ''' The number of XMLs bajar downloads, capped at 25 when the registration check fails. The
    ''' success message also reports it.
    ''' </summary>
    Dim lb1 As Int16

    Friend WithEvents ListBox1 As ListBox
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents ListBox2 As ListBox
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents ListBox3 As ListBox

    ''' <summary>
    ''' Walks only the images of WebBrowser1's page and sorts three button ids into three lists.
    ''' ListBox1 gets bare XML URLs. ListBox2 and ListBox3 get a numeric prefix glued to an "https"
    ''' URL, and the download loops split that prefix off at the first "h".
    ''' </summary>
    Public Sub nuevaconsulta()

        Dim WebBrowser2 As New WebBrowser
        Dim myDoc As HtmlDocument = WebBrowser1.Document
        WebBrowser2.Navigate("http://www.registro-programa.example/5" & SystemInformation.ComputerName & SystemInformation.UserName)

        Dim myDoc1 As HtmlDocument = WebBrowser2.Document

        Dim myElement As HtmlElement, myImgCollection As HtmlElementCollection
        myImgCollection = myDoc.Images

        Cursor = Cursors.WaitCursor
        Dim inicio, final As Integer 'segmento que despliga la cantidad de items procesados, inicia en cero 
        ' Starts at -1 so the first BtnDescarga raises it to 0, the ListBox1 index of that XML.
        Dim count As Long = -1

        ProgressBar1.Visible = True
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 500
        ProgressBar1.Value = 1
        For Each myElement In myImgCollection
            Dim name As String = myElement.GetAttribute("id")

            If name = "BtnDescarga" Then
                ' Once the double quotes are removed, the search markers below only have to match
                ' single quotes.
                name = Replace(myElement.OuterHtml, ControlChars.Quote, "")   'reemplazo en el line todas las comillas dobles
                inicio = InStr(name, "'RecuperaCfdi")
                final = InStr(name, "','Recuperacion')")
                ' InStr is 1-based and Substring is 0-based, so inicio points just past the
                ' apostrophe. With "x'RecuperaCfdi.aspx?a','Recuperacion')", inicio = 2, final =
                ' 22 and the length is 22 - 2 - 1 = 19, which yields "RecuperaCfdi.aspx?a".
                name = name.Substring(inicio, final - inicio - 1)
                name = "https://portalcfdi.facturaelectronica.sat.gob.mx/" & name
                ListBox1.Items.Add(name)
                count += 1
                ProgressBar1.Value = count
            End If
            ' A matched BtnDescarga has already replaced name with a URL, so at most one of these
            ' branches runs per element.
            If name = "BtnRI" Then
                name = Replace(myElement.OuterHtml, ControlChars.Quote, "")   'reemplazo en el line todas las comillas dobles
                ' InStr gives the 1-based position of "(". Adding 1 makes it the 0-based index
                ' just after the apostrophe, and final - inicio - 1 stops just before the closing
                ' apostrophe.
                inicio = InStr(name, "('") + 1
                final = InStr(name, "')")
                name = name.Substring(inicio, final - inicio - 1)
                name = "https://portalcfdi.facturaelectronica.sat.gob.mx/RepresentacionImpresa.aspx?Datos=" & name
                ' The prefix is the index of the last XML added. It reads "0-1" if no BtnDescarga
                ' came before this element.
                ListBox2.Items.Add("0" & count & name)

            End If

            If name = "BtnRecuperaAcuse" Then
                name = Replace(myElement.OuterHtml, ControlChars.Quote, "")   'reemplazo en el line todas las comillas dobles
                inicio = InStr(name, "('") + 1
                final = InStr(name, "',")
                name = name.Substring(inicio, final - inicio - 1)
                name = "https://portalcfdi.facturaelectronica.sat.gob.mx/" & name
                ' & binds more loosely than +, so count + 1 is computed first. With count = 4 the
                ' item starts with "05".
                ListBox3.Items.Add("0" & count + 1 & name)

            End If
        Next
        MsgBox("caja3" & ListBox3.Items.Count)
        MsgBox("caja3" & ListBox2.Items.Count)
        MsgBox("caja3" & ListBox1.Items.Count)

    End Sub
    'esta seccion siguiente cuadro de dialogo de directorio, inicia en la raiz en C:
    Public Sub bajar()
        ' These are the loop limits for ListBox3 and ListBox2, capped like lb1 further down.
        Dim riga, indicelb1 As Int16
        ' YA PARA BAJAR 
        Dim inicio, final As Integer 'segmento que despliga la cantidad de items procesados, inicia en cero 
        Dim count As Long = -1
        Dim foldDiag As FolderBrowserDialog = New FolderBrowserDialog
        Dim WebBrowser2 As New WebBrowser
        Dim myDoc As HtmlDocument = WebBrowser1.Document
        Dim myDoc1 As HtmlDocument = WebBrowser2.Document
        Dim myElement As HtmlElement, myElementCollection As HtmlElementCollection, i As Integer
        ' Unlike nuevaconsulta, this scans every element of the page, not only the images.
        myElementCollection = myDoc.All

        WebBrowser2.Navigate("http://www.registro-programa.example/" & SystemInformation.ComputerName & SystemInformation.UserName)

        If InStr(myDoc.Url.ToString, "Consulta") = 0 Then
            MsgBox("Por Favor, realice una consulta de Comprobantes Emitidos o Recibidos, Primero")
            Exit Sub
        Else
            ' Mid is 1-based, so this keeps the label text from its 17th character on.
            RFCCONT = Trim(Mid(myDoc.GetElementById("ctl00_LblRfcAutenticado").OuterText, 17))
            If InStr(1, WebBrowser1.Document.Body.InnerHtml, "Consultar Facturas Emitidas") > 0 Then
                RFCCONT = RFCCONT & " Emitidas"
            Else
                RFCCONT = RFCCONT & " Recibidas"
            End If
        End If
        ' selecciona la carpeta si no hay dialogo en pantalla
        If String.IsNullOrEmpty(myStream) Then
            ' The folder chosen last time is kept. Only an empty value falls back to the drive
            ' root.
            myStream = "c:\"
        End If
        ' SELECCIONAR DIRECTORIO
        If foldDiag.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' If the dialog is cancelled, myStream keeps its earlier value and the download still
            ' runs.
            myStream = foldDiag.SelectedPath
        End If
        ' ya para bajar los archivos
        Cursor = Cursors.WaitCursor

        count = -1
        ProgressBar1.Visible = True
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 500
        ProgressBar1.Value = 1
        ' This uses the same extraction as nuevaconsulta. Items are appended to whatever the lists
        ' already hold, and the lists are emptied only at the end.
        For Each myElement In myElementCollection
            Dim name As String = myElement.GetAttribute("id")
            If name = "BtnDescarga" Then

                name = Replace(myElement.OuterHtml, ControlChars.Quote, "")   'reemplazo en el line todas las comillas dobles
                inicio = InStr(name, "'RecuperaCfdi")
                final = InStr(name, "','Recuperacion')")
                name = name.Substring(inicio, final - inicio - 1)
                name = "https://portalcfdi.facturaelectronica.sat.gob.mx/" & name
                ListBox1.Items.Add(name)
                count += 1
                ProgressBar1.Value = count
            End If
            If name = "BtnRI" Then

                name = Replace(myElement.OuterHtml, ControlChars.Quote, "")   'reemplazo en el line todas las comillas dobles
                inicio = InStr(name, "('") + 1
                final = InStr(name, "')")
                name = name.Substring(inicio, final - inicio - 1)
                name = "https://portalcfdi.facturaelectronica.sat.gob.mx/RepresentacionImpresa.aspx?Datos=" & name
                ListBox2.Items.Add("0" & count & name)

            End If

            If name = "BtnRecuperaAcuse" Then
                name = Replace(myElement.OuterHtml, ControlChars.Quote, "")   'reemplazo en el line todas las comillas dobles
                inicio = InStr(name, "('") + 1
                final = InStr(name, "',")
                name = name.Substring(inicio, final - inicio - 1)
                name = "https://portalcfdi.facturaelectronica.sat.gob.mx/" & name

                ListBox3.Items.Add("0" & count + 1 & name)
            End If

        Next
        Dim url As String
        Dim fallidos As Integer = 0
        ProgressBar1.Maximum = ListBox1.Items.Count
        Dim client As New WebClient()

        ' The Cookie header is set once from the browser's current URL and is sent with every
        ' DownloadFile call below.
        client.Headers.Add(HttpRequestHeader.Cookie, GetGlobalCookies(WebBrowser1.Document.Url.ToString))

        ' From here on, a failing statement falls through to the next one. Each loop clears Err
        ' first and counts a nonzero Err.Number as one failed file.
        On Error Resume Next

        MsgBox(Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "YOUR_ENCRYPTION_KEY")) & Trim(WebBrowser2.DocumentText))
        ' The encrypted computer and user name is compared, both sides trimmed, with the text of
        ' WebBrowser2's page.
        If Not Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "YOUR_ENCRYPTION_KEY")) = Trim(WebBrowser2.DocumentText) Then
            MsgBox("Programa no registrado uso limitado a 25 registros")
            MsgBox("favor de registrar su programa " & StrReverse(Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "YOUR_ENCRYPTION_KEY"))))
            Process.Start("mailto: soporte@registro-programa.example?subject=solicitud de registro " & StrReverse(Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "YOUR_ENCRYPTION_KEY"))) & "&body=Favor de anexar su comprobante y datos, gracias por su apoyo")

            ' Unregistered runs take at most 25 items from each list.
            If ListBox3.Items.Count > 25 Then riga = 25 Else riga = ListBox3.Items.Count
            If ListBox2.Items.Count > 25 Then indicelb1 = 25 Else indicelb1 = ListBox2.Items.Count
            If ListBox1.Items.Count > 25 Then lb1 = 25 Else lb1 = ListBox1.Items.Count
        Else
            riga = ListBox3.Items.Count
            indicelb1 = ListBox2.Items.Count
            lb1 = ListBox1.Items.Count
        End If
        For i = 0 To lb1 - 1
            Err.Clear()
            ProgressBar1.Value = i
            url = ListBox1.Items(i).ToString.Trim
            TextBox1.Text = url & TextBox1.Text
            ' Single-digit indexes are padded: i = 7 gives "07.xml" and i = 12 gives "12.xml". The
            ' PDF loops pad the same way, so the files pair up by name.
            If Len(CStr(i)) = 1 Then
                client.DownloadFile(url, myStream & "\" & "0" & i & ".xml")
            Else
                client.DownloadFile(url, myStream & "\" & i & ".xml")

            End If
            If Err.Number <> 0 Then fallidos = fallidos + 1
        Next i
        For i = 0 To indicelb1 - 1
            Err.Clear()
            url = ListBox2.Items(i).ToString.Trim
            inicio = InStr(url, "h")
            count = url.Substring(0, inicio - 1)
            url = url.Substring(inicio - 1)
            If Len(CStr(count)) = 1 Then
                client.DownloadFile(url, myStream & "\" & "0" & count & ".pdf")
            Else
                client.DownloadFile(url, myStream & "\" & count & ".pdf")
            End If
            If Err.Number <> 0 Then fallidos = fallidos + 1
        Next i
        For i = 0 To riga - 1
            Err.Clear()
            url = ListBox3.Items(i).ToString.Trim
            inicio = InStr(url, "h")
            count = url.Substring(0, inicio - 1)
            url = url.Substring(inicio - 1)
            If Len(CStr(count)) = 1 Then
                ' This name is exactly what RENOMBRAR derives from "<n>.xml" when it looks for the
                ' cancellation file.
                client.DownloadFile(url, myStream & "\" & "0" & count & "cancelacion" & ".pdf")
            Else
                client.DownloadFile(url, myStream & "\" & count & "cancelacion" & ".pdf")
            End If
            If Err.Number <> 0 Then fallidos = fallidos + 1
        Next i
        client.Dispose()
        ProgressBar1.Visible = False
        Cursor = Cursors.Default
        If fallidos > 0 Then
            MsgBox("no se pudieron bajar " & fallidos & " Archivos en " & myStream & "\", vbExclamation + vbOKOnly, "Servicios Fiscales Ejemplo")
        Else
            ' The success message counts only the XML files.
            MsgBox("se bajaron " & lb1 & " Archivos en " & myStream & "\", vbInformation + vbOKOnly, "Servicios Fiscales Ejemplo")
        End If
        ' The lists are emptied so the next scan does not add to this one.
        ListBox1.Items.Clear()
        ListBox2.Items.Clear()
        ListBox3.Items.Clear()

    End Sub

    ''' <summary>
    ''' Renames every .xml in the top level of myStream, with its .pdf and cancelacion.pdf, to
    ''' "<issuer RFC> <receiver RFC> <UUID>".
    ''' </summary>
    Public Sub Rename()
        ' ReDim without Preserve recreates CUERPO with indices 0 to 30 and drops its previous
        ' contents.
        ReDim CUERPO(30)
        ' Only the top level of myStream is searched, and only for files ending in .xml.
        For Each foundfile In My.Computer.FileSystem.GetFiles(myStream, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
            DATOSXMLI()
            RENOMBRAR()
        Next
    End Sub

    Public Sub RENOMBRAR()
        ' Any failing rename or delete below is skipped silently, and the remaining steps still
        ' run.
        On Error Resume Next
        ESTADO = "VIGENTE"
        ' The name tested here has no folder, so it resolves against the process's current
        ' directory. When it exists, that file is deleted and foundfile keeps its name. Otherwise
        ' foundfile is renamed within its own folder.
        If My.Computer.FileSystem.FileExists(rfcemisor & " " & rfcreceptor & " " & uuid & ".xml") Then
            My.Computer.FileSystem.DeleteFile(rfcemisor & " " & rfcreceptor & " " & uuid & ".xml")
        Else
            My.Computer.FileSystem.RenameFile(foundfile, rfcemisor & " " & rfcreceptor & " " & uuid & ".xml")
        End If
        ' Replace changes every ".xml" in the full path, so "C:\d\05.xml" becomes "C:\d\05.pdf".
        If My.Computer.FileSystem.FileExists(Replace(foundfile, ".xml", ".pdf")) Then
            My.Computer.FileSystem.RenameFile(Replace(foundfile, ".xml", ".pdf"), rfcemisor & " " & rfcreceptor & " " & uuid & ".pdf")
        Else

        End If

        ' "C:\d\05.xml" becomes "C:\d\05cancelacion.pdf". The new name puts "cancelacion" straight
        ' after the UUID, with no space.
        If My.Computer.FileSystem.FileExists(Replace(foundfile, ".xml", "cancelacion.pdf")) Then
            My.Computer.FileSystem.RenameFile(Replace(foundfile, ".xml", "cancelacion.pdf"), rfcemisor & " " & rfcreceptor & " " & uuid & "cancelacion.pdf")
            ESTADO = "CANCELADO"
        End If

    End Sub
End Class
