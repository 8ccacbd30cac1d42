' Stand-in for the Xheo.Licensing library, which no registry serves: only what TaldeLioAutoEmail uses.
' It holds no key and accepts no serial number, so every licensed component gets an evaluation licence.
Imports System.ComponentModel

''' <summary>Names the LicenseHelper that a licensed assembly supplies.</summary>
<AttributeUsage(AttributeTargets.Assembly)> _
Public NotInheritable Class LicenseHelperAttribute
    Inherits Attribute

    Private ReadOnly _HelperType As Type

    Public Sub New(ByVal helperType As Type)
        _HelperType = helperType
    End Sub

    Public ReadOnly Property HelperType() As Type
        Get
            Return _HelperType
        End Get
    End Property
End Class

''' <summary>Supplies licensing details, such as a serial number, from the licensed assembly.</summary>
Public MustInherit Class LicenseHelper
    Public MustOverride ReadOnly Property ProvidesSerialNumber() As Boolean
    Public MustOverride ReadOnly Property ProvidesSupportInfo() As Boolean
    Public MustOverride Function GetSerialNumber(ByVal license As ExtendedLicense) As String
End Class

''' <summary>An evaluation licence: it carries no key.</summary>
Public Class ExtendedLicense
    Inherits License

    Public Overrides ReadOnly Property LicenseKey() As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides Sub Dispose()
    End Sub
End Class

Public Class ExtendedLicenseProvider
    Inherits LicenseProvider

    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, _
        ByVal instance As Object, ByVal allowExceptions As Boolean) As License

        Dim license As New ExtendedLicense()
        Dim named As LicenseHelperAttribute = CType(Attribute.GetCustomAttribute(type.Assembly, _
            GetType(LicenseHelperAttribute)), LicenseHelperAttribute)

        If named IsNot Nothing Then
            Dim helper As LicenseHelper = CType(Activator.CreateInstance(named.HelperType), LicenseHelper)
            If helper.ProvidesSerialNumber Then
                ' No key is held to check the serial number against, so none is accepted.
                helper.GetSerialNumber(license)
            End If
        End If

        Return license
    End Function
End Class
