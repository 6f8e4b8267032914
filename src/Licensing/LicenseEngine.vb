Imports System.Net
Imports System.Web

Namespace Licensing

    ''' <summary>
    ''' Sets the licence level of Configuration.Current. No licence code scheme is held here, so
    ''' no code is accepted: a request made on this machine (Request.IsLocal) to localhost or a
    ''' loopback address gets the development licence with every feature; any other host, a
    ''' client elsewhere, and a call without a request are refused.
    ''' </summary>
    Friend Class LicenseEngine

        Private _licenseLevel As LicenseLevel = LicenseLevel.None

        Friend ReadOnly Property LicenseLevel() As LicenseLevel
            Get
                Return _licenseLevel
            End Get
        End Property

        ''' <summary>
        ''' Throws LicenseException, with the message that Settings shows, for a host or a client
        ''' that is not this machine, and without a request.
        ''' </summary>
        Friend Function Initialise() As LicenseLevel
            Dim config As ConfigurationContainer = Configuration.Current
            Dim host As String = RequestHost()
            Dim isLocal As Boolean = False
            Try
                isLocal = HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Request.IsLocal
            Catch
            End Try

            config.License_LicenseLevel = LicenseLevel.None
            config.License_IsValid = False
            config.License_LicenseFor = host
            config.License_LicenseNumber = ""

            If Not isLocal OrElse Not IsThisMachine(host) Then
                Throw New LicenseException("BrivoRa.NET is not licensed for " & host & ". No licence code is required for development using http://localhost/.")
            End If

            _licenseLevel = LicenseLevel.EnterpriseServer
            config.License_LicenseLevel = _licenseLevel
            config.License_IsValid = True
            config.License_LicenseNumber = "Development"
            Return _licenseLevel
        End Function

        ''' <summary>The request's host, or without a request the configured server name, which
        ''' only names the refusal.</summary>
        Private Shared Function RequestHost() As String
            Dim host As String = Nothing
            Try
                If HttpContext.Current IsNot Nothing Then host = If(HttpContext.Current.Request.ServerVariables("HTTP_HOST"), HttpContext.Current.Request.Url.Host)
            Catch
            End Try
            If String.IsNullOrEmpty(host) Then host = If(Configuration.Current.ServerName, "")
            ' Drop the port: "localhost:8080" gives "localhost", "[::1]:8080" gives "[::1]".
            If host.StartsWith("[") Then
                host = host.Substring(0, host.IndexOf("]") + 1)
            ElseIf host.IndexOf(":") > -1 Then
                host = host.Substring(0, host.IndexOf(":"))
            End If
            Return host.ToLower()
        End Function

        Private Shared Function IsThisMachine(ByVal host As String) As Boolean
            If host = "localhost" Then Return True
            Dim address As IPAddress = Nothing
            Return IPAddress.TryParse(host.Trim("["c, "]"c), address) AndAlso IPAddress.IsLoopback(address)
        End Function

    End Class

    ''' <summary>The site is not licensed for the host it was reached under.</summary>
    Public Class LicenseException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
