Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions

' Posts the tests' pages in site/ as a browser does, on the host that ../serve started (SITE, MAILDIR).
Public Module Host
    Public ReadOnly Site As String = Environment.GetEnvironmentVariable("SITE")
    Public ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {
        .BaseAddress = New Uri("http://127.0.0.1:8080/")}

    Sub New()
        ' The site's pages find ManualPage in this assembly; XML logs start afresh, their columns made on the first post.
        File.Copy(GetType(Host).Assembly.Location, Path.Combine(Site, "bin", "TaldeLioAutoEmail.Tests.dll"), True)
        For Each log In Directory.GetFiles(Path.Combine(Site, "App_Data"), "*.xml")
            File.Delete(log)
        Next
    End Sub

    Public Function NewId() As String
        Return Guid.NewGuid().ToString("N")
    End Function

    ' GETs the page, then posts its form back with "Name=value" fields and (name, file name, bytes) uploads.
    Public Function Post(page As String, fields As String(), ParamArray uploads As Tuple(Of String, String, Byte())()) As HttpResponseMessage
        Dim form As New MultipartFormDataContent()
        For Each hidden As Match In Regex.Matches(Client.GetStringAsync(page).Result, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            form.Add(New StringContent(hidden.Groups(2).Value), hidden.Groups(1).Value)
        Next
        For Each field In fields
            form.Add(New StringContent(field.Substring(field.IndexOf("="c) + 1)), field.Substring(0, field.IndexOf("="c)))
        Next
        For Each upload In uploads
            form.Add(New ByteArrayContent(upload.Item3), upload.Item1, upload.Item2)
        Next
        Return Client.PostAsync(page, form).Result
    End Function

    ' The mails stored by the SMTP server that hold the text.
    Public Function Mails(text As String) As String()
        Return Directory.GetFiles(Path.Combine(Environment.GetEnvironmentVariable("MAILDIR"), "new")) _
            .Select(Function(name) File.ReadAllText(name)).Where(Function(mail) mail.Contains(text)).ToArray()
    End Function

    ' The rows of an XML log in App_Data, as field name to value.
    Public Function LogRows(name As String) As List(Of Dictionary(Of String, String))
        Return XDocument.Load(Path.Combine(Site, "App_Data", name)).Root.Elements("User") _
            .Select(Function(row) row.Elements().ToDictionary(Function(e) e.Name.LocalName, Function(e) e.Value)).ToList()
    End Function
End Module

' Page code of Manual.aspx: its AutoEmail waits for the Now button.
Public Class ManualPage
    Inherits System.Web.UI.Page

    Protected Mailer As AutoEmail

    Protected Sub Now_Click(sender As Object, e As EventArgs)
        Mailer.Initiate()
    End Sub
End Class
