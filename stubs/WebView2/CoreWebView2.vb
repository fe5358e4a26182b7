' Stand-in for Microsoft.Web.WebView2.Core, whose browser needs Microsoft Edge's WebView2 runtime
' (Windows only). A plain browser core: it GETs a page with the cookies it holds for that address,
' keeps the cookies of the answer and shows the answer's text. Only the members HSSP Prime calls.
' See README.md.
Imports System.Net
Imports System.Net.Http

Namespace Microsoft.Web.WebView2.Core

    Public Enum CoreWebView2CookieSameSiteKind
        None
        Lax
        Strict
    End Enum

    Public Enum CoreWebView2ServerCertificateErrorAction
        AlwaysAllow
        Cancel
        [Default]
    End Enum

    Public Class CoreWebView2Environment
        ''' <summary>Cookies are held in memory, so no folder is used.</summary>
        Public Shared Function CreateAsync(browserExecutableFolder As String, userDataFolder As String, options As Object) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment())
        End Function
    End Class

    Public Class CoreWebView2Settings
        Public Property IsPasswordAutosaveEnabled As Boolean = True
        Public Property IsGeneralAutofillEnabled As Boolean = True
        Public Property AreHostObjectsAllowed As Boolean = True
        Public Property IsWebMessageEnabled As Boolean = True
    End Class

    Public Class CoreWebView2Cookie
        Public Property Name As String
        Public Property Value As String
        Public Property Domain As String
        Public Property Path As String
        ''' <summary>Date.MinValue for a session cookie.</summary>
        Public Property Expires As DateTime
        Public Property IsHttpOnly As Boolean
        Public Property IsSecure As Boolean
        Public Property SameSite As CoreWebView2CookieSameSiteKind

        Public ReadOnly Property IsSession As Boolean
            Get
                Return Expires = Date.MinValue
            End Get
        End Property
    End Class

    Public Class CoreWebView2CookieManager
        Friend Jar As New CookieContainer()

        ''' <summary>The held cookies whose domain and path match the address.</summary>
        Public Function GetCookiesAsync(uri As String) As Task(Of List(Of CoreWebView2Cookie))
            Return Task.FromResult(Jar.GetCookies(New Uri(uri)).Cast(Of Cookie)().Select(
                Function(c) New CoreWebView2Cookie With {.Name = c.Name, .Value = c.Value, .Domain = c.Domain, .Path = c.Path,
                                                         .Expires = c.Expires, .IsHttpOnly = c.HttpOnly, .IsSecure = c.Secure}).ToList())
        End Function

        Public Function CreateCookie(name As String, value As String, domain As String, path As String) As CoreWebView2Cookie
            Return New CoreWebView2Cookie With {.Name = name, .Value = value, .Domain = domain, .Path = path}
        End Function

        ''' <summary>
        ''' A domain without a leading dot makes a host-only cookie, which the host's own Set-Cookie
        ''' of the same name and path replaces; one with a leading dot is kept as given.
        ''' </summary>
        Public Sub AddOrUpdateCookie(cookie As CoreWebView2Cookie)
            Dim added As New Cookie(cookie.Name, cookie.Value, cookie.Path) With {
                .Expires = cookie.Expires, .HttpOnly = cookie.IsHttpOnly, .Secure = cookie.IsSecure}
            If cookie.Domain.StartsWith(".") Then added.Domain = cookie.Domain
            Jar.Add(New Uri("https://" & cookie.Domain.TrimStart("."c)), added)
        End Sub

        Public Sub DeleteAllCookies()
            Jar = New CookieContainer()
        End Sub
    End Class

    Public Class CoreWebView2NavigationStartingEventArgs
        Inherits EventArgs
        Public Property Uri As String
        Public Property Cancel As Boolean
    End Class

    Public Class CoreWebView2NewWindowRequestedEventArgs
        Inherits EventArgs
        Public Property Handled As Boolean
    End Class

    Public Class CoreWebView2ServerCertificateErrorDetectedEventArgs
        Inherits EventArgs
        Public Property Action As CoreWebView2ServerCertificateErrorAction
    End Class

    Public Class CoreWebView2
        Private ReadOnly _client As New HttpClient(New HttpClientHandler With {.UseCookies = False, .AllowAutoRedirect = False})
        Private ReadOnly _showPage As Action(Of String, String)

        Public ReadOnly Property Settings As New CoreWebView2Settings()
        Public ReadOnly Property CookieManager As New CoreWebView2CookieManager()

        Public Event NavigationStarting As EventHandler(Of CoreWebView2NavigationStartingEventArgs)
        ''' <summary>This browser opens no new windows, so it is never raised.</summary>
        Public Event NewWindowRequested As EventHandler(Of CoreWebView2NewWindowRequestedEventArgs)
        ''' <summary>A certificate error always cancels the load here, so it is never raised.</summary>
        Public Event ServerCertificateErrorDetected As EventHandler(Of CoreWebView2ServerCertificateErrorDetectedEventArgs)

        Friend Sub New(showPage As Action(Of String, String))
            _showPage = showPage
        End Sub

        ''' <summary>
        ''' NavigationStarting comes first; a cancelled navigation loads nothing.
        ''' </summary>
        Public Async Sub Navigate(uri As String)
            Dim args As New CoreWebView2NavigationStartingEventArgs With {.Uri = uri}
            RaiseEvent NavigationStarting(Me, args)
            If args.Cancel Then Return
            Try
                Dim address As New Uri(uri)
                Using request As New HttpRequestMessage(HttpMethod.Get, address)
                    Dim cookies = CookieManager.Jar.GetCookieHeader(address)
                    If cookies <> "" Then request.Headers.Add("Cookie", cookies)
                    Using response = Await _client.SendAsync(request)
                        Dim setCookies As IEnumerable(Of String) = Nothing
                        If response.Headers.TryGetValues("Set-Cookie", setCookies) Then
                            For Each header In setCookies
                                CookieManager.Jar.SetCookies(address, header)
                            Next
                        End If
                        _showPage(uri, Await response.Content.ReadAsStringAsync())
                    End Using
                End Using
            Catch ex As Exception
                _showPage(uri, "This page could not be loaded: " & ex.Message)
            End Try
        End Sub
    End Class
End Namespace
