' Asks a licensing web service which licenses an account can use for a product on this machine.
' RequestLicenses builds an XML request from AccountName, Password, the machine name and
' ProductName, posts it to Url, and keeps the parsed reply in ResponseDocument. LicenseCount reads
' that reply, so it stays 0 until RequestLicenses has succeeded.
Imports System.Net
Imports System.Security.Authentication

Public Class LicenseActivationContext
    Public Property AccountName As String
    Public Property Password As String
    Public Property ProductName As String
    Public Property SelectedLicenseKey As String
    Public Property ResponseDocument As Xml.XmlDocument
    Public Property Url As String = "https://www.licensing-service.example/licensing/available.aspx"

    Public ReadOnly Property LicenseCount As Integer
        Get
            ' Counts License elements at any depth in the reply.
            Return If(ResponseDocument Is Nothing, 0, ResponseDocument.SelectNodes("//License").Count)
        End Get
    End Property

    Public Function RequestLicenses() As Boolean
        Dim RequestDocument As New Xml.XmlDocument
        Dim AvailableLicensesNode As Xml.XmlNode = RequestDocument.AppendChild(RequestDocument.CreateElement("AvailableLicenses"))
        Dim AccountNameNode As Xml.XmlNode = AvailableLicensesNode.AppendChild(RequestDocument.CreateElement("AccountName"))
        Dim PasswordNode As Xml.XmlNode = AvailableLicensesNode.AppendChild(RequestDocument.CreateElement("Password"))
        Dim MachineNameNode As Xml.XmlNode = AvailableLicensesNode.AppendChild(RequestDocument.CreateElement("MachineName"))
        Dim ProductNameNode As Xml.XmlNode = AvailableLicensesNode.AppendChild(RequestDocument.CreateElement("ProductName"))
        AccountNameNode.InnerText = AccountName
        PasswordNode.InnerText = Password
        MachineNameNode.InnerText = System.Environment.MachineName
        ProductNameNode.InnerText = ProductName
        Dim Request As String = RequestDocument.OuterXml

        ' Ensure TLS 1.1 and 1.2 are available for connectivity below, in addition to the default protocols.
        ' SslProtocols and SecurityProtocolType share numeric values, which is what makes the cast
        ' below valid. The setting is process-wide and affects every later connection
        ' in the application domain.
        Dim SecurityProtocol As SslProtocols = SslProtocolsExtensions.Tls11 Or SslProtocolsExtensions.Tls12 Or SslProtocols.Default
        ServicePointManager.SecurityProtocol = CType(SecurityProtocol, SecurityProtocolType)

        Dim HttpRequest As WebRequest = Net.WebRequest.Create(Url)
        HttpRequest.Method = "POST"
        ' This is the UTF-8 byte count, which matches what the StreamWriter below sends because
        ' its default encoding is UTF-8 without a byte order mark; a character count would be too
        ' small whenever a value contains non-ASCII text.
        HttpRequest.ContentLength = Text.Encoding.UTF8.GetByteCount(Request)
        HttpRequest.ContentType = "text/xml"

        Dim RequestWriter As New IO.StreamWriter(HttpRequest.GetRequestStream())
        RequestWriter.Write(Request)
        ' Closing flushes and ends the request body, which has to happen before GetResponse.
        RequestWriter.Close()

        ' A failed connection or an error HTTP status raises a WebException here, and this method
        ' does not catch it.
        Dim HttpResponse As WebResponse = HttpRequest.GetResponse()
        Dim ResponseReader As New IO.StreamReader(HttpResponse.GetResponseStream())
        Dim ResponseText As String = ResponseReader.ReadToEnd()
        HttpResponse.Close()

        ResponseDocument = New Xml.XmlDocument
        ' With no resolver, references to external resources in the reply are not fetched while it
        ' is parsed.
        ResponseDocument.XmlResolver = Nothing
        ResponseDocument.LoadXml(ResponseText)
        ' An AuthenticationFailure element anywhere makes this False; a reply without one returns
        ' True even if it lists no licenses.
        Return (ResponseDocument.SelectNodes("//AuthenticationFailure").Count = 0)
    End Function

    Public Class SslProtocolsExtensions
        Public Const Tls12 As SslProtocols = SslProtocols.Tls12
        Public Const Tls11 As SslProtocols = SslProtocols.Tls11
    End Class

End Class
