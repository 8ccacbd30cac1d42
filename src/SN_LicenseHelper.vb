' Supplies the licensing framework with a serial number, and the assembly attribute registers this
' helper for that purpose. GetSerialNumber checks the web cache first, then falls back to
' appSettings and caches any non-blank value so later calls skip the configuration read.
#Region " Imports "

Option Explicit On
Option Strict On
Option Infer Off

Imports System.Configuration
Imports System.Web
Imports Xheo.Licensing

#End Region

<Assembly: LicenseHelperAttribute(GetType(SN_LicenseHelper))>

Public Class SN_LicenseHelper
    Inherits LicenseHelper

#Region " Private Members "

    ''' <summary>
    ''' Captured when the helper is constructed, so outside a request it is Nothing and
    ''' GetSerialNumber falls into the Catch and returns "".
    ''' </summary>
    Private _context As HttpContext = HttpContext.Current
    Private ReadOnly _isWebApp As Boolean
    Private ReadOnly _isWin As Boolean

#End Region

#Region " Public Interface "

    Public Overrides ReadOnly Property ProvidesSerialNumber() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ProvidesSupportInfo() As Boolean
        Get
            Return False
        End Get
    End Property


    Public Overrides Function GetSerialNumber( _
        ByVal license As Xheo.Licensing.ExtendedLicense) _
        As String

        Dim SN As String = ""

        Try

            'First try getting the SN from th cache
            If Not IsNothing(_context.Cache("AE_SerialNumber")) Then
                SN = CStr(_context.Cache("AE_SerialNumber"))
                ' Leaves the Try so the configuration read is skipped.
                Exit Try
            End If

            ' No CACHE try getting from Web.config
            SN = System.Configuration.ConfigurationSettings.AppSettings("AE_SerialNumber")
            ' A missing key makes SN Nothing, Trim turns that into "", and nothing is cached.
            If Trim(SN) <> "" Then
                ' Got it from the web.config so cache it
                _context.Cache.Insert("AE_SerialNumber", SN)
            End If

        Catch ex As Exception
            ' Do Nothing
        End Try

        ' Trim also applies to a cached value, so "ABC " returns "ABC".
        Return Trim(SN)

    End Function


#End Region

End Class
