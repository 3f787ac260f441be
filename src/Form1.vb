Imports System
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Windows.Forms
Imports System.Net.Cache
Imports System.Security
Imports System.Web
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports System.Xml.Serialization
Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Embedded browser that shows the portal pages; its zoom is set through the ActiveX ExecWB
    ''' call rather than a managed property.
    ''' </summary>
    Friend WithEvents WebBrowser1 As System.Windows.Forms.WebBrowser
    Friend WithEvents Button9 As System.Windows.Forms.Button
    ''' <summary>
    ''' Shared text buffer that Button1_Click empties after bajar, hoja and Rename have run, so each
    ''' click starts with nothing left over from the previous run.
    ''' </summary>
    Dim myStream As String

    ''' <summary>
    ''' Flag for InternetGetCookieEx that makes it include HttpOnly cookies, which script in the
    ''' page cannot read.
    ''' </summary>
    Private Const INTERNET_COOKIE_HTTPONLY As Integer = &H2000

    ''' <summary>
    ''' Unicode entry point of wininet. The size argument is passed ByRef: it goes in as the buffer
    ''' capacity in characters and comes back holding the length actually needed or written.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("wininet.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, EntryPoint:="InternetGetCookieExW", SetLastError:=True)>
    Private Shared Function InternetGetCookieEx(ByVal url As String, ByVal cookieName As String, ByVal cookieData As StringBuilder, ByRef size As UInteger, ByVal flags As Integer, ByVal reserved As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Command ID that ExecWB uses for optical zoom. The zoom value passed with it is a percentage.
    ''' </summary>
    Public Enum Exec
        OLECMDID_OPTICAL_ZOOM = 63
    End Enum

    ''' <summary>
    ''' DODEFAULT lets the browser decide whether to show UI. PROMPTUSER is the option PerformZoom
    ''' uses.
    ''' </summary>
    Public Enum ExecOpt
        OLECMDEXECOPT_DODEFAULT = 0
        OLECMDEXECOPT_PROMPTUSER = 1
    End Enum

    ''' <summary>
    ''' Startup runs in a fixed order: force TLS 1.2, show the licence notice, check the run period,
    ''' check registration, then apply a 110% zoom.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        MsgBox("Este programa En su versión 5.2404 Se distribuye bajo Licencia de uso, sin garantia alguna o responsabilidad por su uso. Si te es de utilidad y/o deseas hacer algún comentario, mandar un email a soporte@servicios.example", MsgBoxStyle.Information, "Servicios Fiscales Ejemplo")
        ' The program ends at once unless the current month and year, formatted as MMyy, equal one
        ' of the listed values.
        If Format(Now, "MMyy") <> "0424" And Format(Now, "MMyy") <> "0524" And Format(Now, "MMyy") <> "0624" And Format(Now, "MMyy") <> "0724" And Format(Now, "MMyy") <> "0824" And Format(Now, "MMyy") <> "0924" And Format(Now, "MMyy") <> "1024" And Format(Now, "MMyy") <> "1124" And Format(Now, "MMyy") <> "1224" Then
            MsgBox("El programa tiene una nueva actualización por favor solicitala al email soporte@servicios.example", MsgBoxStyle.Information, "Servicios Fiscales Ejemplo")
            End
        End If

        Dim WebBrowserReg As New System.Windows.Forms.WebBrowser
        Dim WebBrowser As System.Windows.Forms.HtmlDocument
        WebBrowser = WebBrowser1.Document
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ' The hidden browser is asked for a page whose path is the machine name joined to the user
        ' name. Its returned text is then compared as the registration answer.
        WebBrowserReg.Navigate("http://www.servicios.example/" & SystemInformation.ComputerName & SystemInformation.UserName)
        Dim WebBrowserc As System.Windows.Forms.HtmlDocument
        WebBrowserc = WebBrowserReg.Document

        ' Shows the reversed local code followed by the reversed server text, so both values can
        ' be compared by eye.
        MsgBox(StrReverse(Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "ENCRYPTION_KEY_PLACEHOLDER"))) & StrReverse(Trim(WebBrowserReg.DocumentText)))
        ' The program counts as registered only when the trimmed encryption of machine name plus
        ' user name equals the trimmed page text exactly.
        If Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "ENCRYPTION_KEY_PLACEHOLDER")) <> Trim(WebBrowserReg.DocumentText) Then
            Dim lll As Integer
            lll = MsgBox("si su programa no esta registrado su uso se esta limitado a 25 registros ¿Desea Registralo?", MsgBoxStyle.YesNo)
            ' MsgBox returns 6 when the user picks Yes, so the request mail is offered only on
            ' that answer.
            If lll = 6 Then
                MsgBox("favor de registrar su programa " & StrReverse(Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "ENCRYPTION_KEY_PLACEHOLDER"))))
                ' The mail subject carries the same reversed code shown to the user, so a request
                ' can be matched to this machine and user.
                Process.Start("mailto: soporte@servicios.example?subject=solicitud de registro " & StrReverse(Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "ENCRYPTION_KEY_PLACEHOLDER"))) & "&body=Favor de anexar su comprobante y datos, gracias por su apoyo")
            End If

        Else
            MsgBox("Programa Registrado, Gracias por su Apoyo")
        End If

        ' Sets the page zoom to 110% with default options.
        WebBrowser1.ActiveXInstance.ExecWB(Exec.OLECMDID_OPTICAL_ZOOM, ExecOpt.OLECMDEXECOPT_DODEFAULT, 110, 0)
    End Sub
    ''' <summary>
    ''' Reaches ExecWB through late binding on an Object. Any COM failure, for example a zoom sent
    ''' before a document exists, is caught and shown as a message instead of crashing.
    ''' </summary>
    Public Sub PerformZoom(ByVal Value As Integer)

        Try
            Dim x As Object = Me.WebBrowser1.ActiveXInstance
            x.ExecWB(Exec.OLECMDID_OPTICAL_ZOOM, ExecOpt.OLECMDEXECOPT_PROMPTUSER, Value, New IntPtr())

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    Private Sub Button9_Click(sender As Object, e As EventArgs) Handles Button9.Click
        ' Resets the zoom to 100%.
        PerformZoom(100)
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' The steps depend on order: bajar runs first, then hoja, then Rename, and the shared buffer
    ''' is cleared last.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        bajar()
        hoja()
        Rename()
        myStream = ""
    End Sub

    ''' <summary>
    ''' Reads the cookies the browser session holds for a URI, including HttpOnly ones, with room
    ''' for 8192 characters. It returns Nothing if the call fails, for example when the cookies need
    ''' more room than the buffer, or when no cookie exists.
    ''' </summary>
    Public Shared Function GetGlobalCookies(uri As String) As String
        Dim uiDataSize As UInteger = 8192
        Dim sbCookieData As New Text.StringBuilder(CInt(uiDataSize))

        If (Not InternetGetCookieEx(uri, Nothing, sbCookieData, uiDataSize, INTERNET_COOKIE_HTTPONLY, IntPtr.Zero) _
            OrElse
            sbCookieData.Length = 0) Then
            Return Nothing
        End If

        Return sbCookieData.ToString
    End Function

    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ' After every completed page load, Ctrl+Plus is sent to whichever window has focus and the
        ' call waits for it to be processed. This raises the zoom one step each time.
        My.Computer.Keyboard.SendKeys("^{+}", True)
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub Label1_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub ProgressBar1_Click(sender As Object, e As EventArgs) Handles ProgressBar1.Click

    End Sub


    Private Sub TextBox1_TextChanged_1(sender As Object, e As EventArgs) Handles TextBox1.TextChanged

    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked

    End Sub


    ''' <summary>
    ''' Runs the same registration check on demand. Unlike startup, it starts the mail request
    ''' without asking when the check fails.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim WebBrowserReg As New System.Windows.Forms.WebBrowser
        Dim WebBrowser As System.Windows.Forms.HtmlDocument
        WebBrowser = WebBrowser1.Document
        WebBrowserReg.Navigate("http://www.servicios.example/" & SystemInformation.ComputerName & SystemInformation.UserName)
        Dim WebBrowserc As System.Windows.Forms.HtmlDocument
        WebBrowserc = WebBrowserReg.Document
        Dim mi As System.Windows.Forms.HtmlElementCollection
        mi = WebBrowser.Images
        MsgBox(StrReverse(Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "ENCRYPTION_KEY_PLACEHOLDER"))) & StrReverse(Trim(WebBrowserReg.DocumentText)))
        If Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "ENCRYPTION_KEY_PLACEHOLDER")) <> Trim(WebBrowserReg.DocumentText) Then
            MsgBox("favor de registrar su programa " & StrReverse(Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "ENCRYPTION_KEY_PLACEHOLDER"))))
            Process.Start("mailto: soporte@servicios.example?subject=solicitud de registro " & StrReverse(Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "ENCRYPTION_KEY_PLACEHOLDER"))) & "&body=Favor de anexar su comprobante y datos, gracias por su apoyo")
        Else
            ' When registered, the reversed code is shown with the confirmation.
            MsgBox(StrReverse(Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "ENCRYPTION_KEY_PLACEHOLDER"))) & " Programa Registrado, Gracias por su Apoyo")
        End If

    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Opens the received-invoice query page and sets the zoom to 70% so more of the page fits.
        WebBrowser1.Navigate(New Uri("https://portalcfdi.facturaelectronica.sat.gob.mx/ConsultaReceptor.aspx"))
        WebBrowser1.ActiveXInstance.ExecWB(Exec.OLECMDID_OPTICAL_ZOOM, ExecOpt.OLECMDEXECOPT_DODEFAULT, 70, 0)
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        ' Opens the issued-invoice query page at the same 70% zoom.
        WebBrowser1.Navigate(New Uri("https://portalcfdi.facturaelectronica.sat.gob.mx/ConsultaEmisor.aspx"))
        WebBrowser1.ActiveXInstance.ExecWB(Exec.OLECMDID_OPTICAL_ZOOM, ExecOpt.OLECMDEXECOPT_DODEFAULT, 70, 0)
    End Sub

    ''' <summary>
    ''' Registration gate for hoja. The sheet step runs only when the check passes; otherwise the
    ''' user gets the request message and mail.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        Dim WebBrowserReg As New System.Windows.Forms.WebBrowser
        Dim WebBrowser As System.Windows.Forms.HtmlDocument
        WebBrowser = WebBrowser1.Document
        WebBrowserReg.Navigate("http://www.servicios.example/" & SystemInformation.ComputerName & SystemInformation.UserName)
        Dim WebBrowserc As System.Windows.Forms.HtmlDocument
        WebBrowserc = WebBrowserReg.Document
        Dim mi As System.Windows.Forms.HtmlElementCollection
        mi = WebBrowser.Images
        ' Unlike the other checks, this one shows both values unreversed, in the form they are
        ' compared.
        MsgBox(Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "ENCRYPTION_KEY_PLACEHOLDER")) & Trim(WebBrowserReg.DocumentText))
        If Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "ENCRYPTION_KEY_PLACEHOLDER")) <> Trim(WebBrowserReg.DocumentText) Then
            MsgBox("favor de registrar su programa " & StrReverse(Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "ENCRYPTION_KEY_PLACEHOLDER"))))
            Process.Start("mailto: soporte@servicios.example?subject=solicitud de registro " & StrReverse(Trim(Crypto.Encrypt(SystemInformation.ComputerName & SystemInformation.UserName, "ENCRYPTION_KEY_PLACEHOLDER"))) & "&body=Favor de anexar su comprobante y datos, gracias por su apoyo")
        Else
            hoja()
        End If

    End Sub
End Class
