Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports Xunit

' The control and its licence helper outside the host.
Public Class ControlTests

    <Fact>
    Public Sub OutsideARequestRendersItsPlaceholder()
        Dim control As New AutoEmail()
        Dim text As New StringWriter()
        control.RenderControl(New HtmlTextWriter(text))
        Assert.Equal("[ASP.NET Auto Email 2.0]", text.ToString())
        Assert.StartsWith(GetType(AutoEmailDesigner).FullName & ",", CType(TypeDescriptor.GetAttributes(control)(GetType(DesignerAttribute)), DesignerAttribute).DesignerTypeName)
        Assert.NotNull(GetType(AutoEmail).Assembly.GetManifestResourceStream("TaldeLio.AutoEmail.AutoEmail.bmp"))
    End Sub

    <Fact>
    Public Sub SerialNumberComesFromTheCacheInsideARequest()
        Assert.Equal(GetType(SN_LicenseHelper), CType(Attribute.GetCustomAttribute(GetType(SN_LicenseHelper).Assembly,
            GetType(Xheo.Licensing.LicenseHelperAttribute)), Xheo.Licensing.LicenseHelperAttribute).HelperType)
        Assert.Equal("", New SN_LicenseHelper().GetSerialNumber(Nothing))
        AppDomain.CurrentDomain.SetData(".appVPath", "/") ' Mono's cache reads the application's settings
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(TextWriter.Null))
        Try
            ' The padded " SN-1 " checks that the helper trims what it reads from the cache.
            ' Outside a request, the assertion above expects an empty string instead of a cache
            ' read.
            HttpRuntime.Cache.Insert("AE_SerialNumber", " SN-1 ")
            Assert.Equal("SN-1", New SN_LicenseHelper().GetSerialNumber(Nothing))
        Finally
            ' Cleanup sits in Finally so that later tests see no cached serial number and no
            ' current context, even when the assertion fails.
            HttpRuntime.Cache.Remove("AE_SerialNumber")
            HttpContext.Current = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub DisposeReleasesTheLicence()
        Dim control As New AutoEmail()
        ' The private _License field is read by reflection because the control offers no member
        ' for it. The test expects an evaluation licence while the control is alive, and Nothing
        ' once Dispose has run.
        Dim licence = GetType(AutoEmail).GetField("_License", BindingFlags.NonPublic Or BindingFlags.Instance)
        Assert.IsType(Of Xheo.Licensing.ExtendedLicense)(licence.GetValue(control))
        control.Dispose()
        Assert.Null(licence.GetValue(control))
    End Sub
End Class
