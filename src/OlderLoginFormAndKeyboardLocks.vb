' Hosts an embedded browser in a dialog where the user signs in to a single website, then confirms
' that sign-in with a separate request. Once the form is shown, the browser is set up and sent to
' the login page. While the form is visible, a timer polls VerifyAsync, which copies the browser's
' cookies onto a direct HTTP request and passes the reply to LoginResponse. A successful check
' sets HasVerifiedSession, sets the dialog result to OK and hides the form. A generation counter,
' raised by ClearSession and Dispose, voids any check that was still in flight when the session
' was reset.
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Net.Http

Friend NotInheritable Class WebsiteLoginForm
    Inherits Form

    Public Const LoginUrl As String = "https://lanverex.co.za/automation/?q=user"
    Private Const StatusUrl As String = "https://lanverex.co.za/automation/?q=node/1&hssp_session=1"

    Private ReadOnly _browser As WebView2 = New WebView2 With {.Dock = DockStyle.Fill}
    Private ReadOnly _message As Label = New Label With {
        .Dock = DockStyle.Top,
        .Height = 56,
        .Text = "Sign in on the ZENVORIO TECH website below. The app verifies your login automatically.",
        .Padding = New Padding(12)}
    ''' <summary>
    ''' Polls every three seconds, and only while the form is visible, because VisibleChanged starts
    ''' and stops it.
    ''' </summary>
    Private ReadOnly _timer As New Timer With {.Interval = 3000}
    ''' <summary>
    ''' Redirects are not followed and the handler keeps no cookie jar. So the only cookies sent are
    ''' those VerifyAsync copies from the browser, and a redirect reply reaches LoginResponse
    ''' unchanged.
    ''' </summary>
    Private ReadOnly _client As HttpClient = New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .UseCookies = False}) With {.Timeout = TimeSpan.FromSeconds(10)}
    ''' <summary>
    ''' Lets one VerifyAsync run at a time, so a timer check and an outside call never overlap.
    ''' </summary>
    Private ReadOnly _verifyLock As New Threading.SemaphoreSlim(1, 1)
    Private _initializing As Boolean
    ''' <summary>
    ''' Set while a tick awaits a check, so ticks that fire meanwhile return at once instead of
    ''' queueing on the semaphore.
    ''' </summary>
    Private _checking As Boolean
    ''' <summary>
    ''' Read when a check starts and compared when it ends; any change means the session was reset
    ''' and the result is thrown away.
    ''' </summary>
    Private _generation As Integer

    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property HasVerifiedSession As Boolean

    Public Sub New()
        Text = "HSSP Prime — Log in to lanverex.co.za"
        ClientSize = New Size(1000, 740)
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.FromArgb(4, 20, 35)
        ForeColor = Color.White
        Font = New Font("Segoe UI", 10)
        Controls.Add(_browser)
        Controls.Add(_message)
        ' Runs on every Shown, but InitializeAsync returns early once the browser exists, so
        ' showing the form again after Hide does not rebuild it.
        AddHandler Shown, Async Sub() Await InitializeAsync()
        AddHandler VisibleChanged, Sub() If Visible Then _timer.Start() Else _timer.Stop()
        AddHandler _timer.Tick, Async Sub()
                                    If _checking OrElse Not Visible Then Return
                                    _checking = True
                                    Try
                                        If Await VerifyAsync() Then
                                            DialogResult = DialogResult.OK
                                            ' Hidden rather than disposed, so the browser and its
                                            ' cookies stay available for a later ClearSession or
                                            ' VerifyAsync.
                                            Hide()
                                        End If
                                    Finally
                                        _checking = False
                                    End Try
                                End Sub
    End Sub

    Public Sub ClearSession()
        ' Raising the generation first makes a check already waiting on a response report false.
        ' Cookies are wiped and the login page reloaded only if the browser has been created.
        _generation += 1
        HasVerifiedSession = False
        If _browser.CoreWebView2 IsNot Nothing Then
            _browser.CoreWebView2.CookieManager.DeleteAllCookies()
            _browser.CoreWebView2.Navigate(LoginUrl)
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _generation += 1
            HasVerifiedSession = False
            If _browser.CoreWebView2 IsNot Nothing Then _browser.CoreWebView2.CookieManager.DeleteAllCookies()
            _timer.Dispose() : _client.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Private Async Function InitializeAsync() As Task
        ' Stops a second Shown from starting setup while CreateAsync is still pending, and stops
        ' any rebuild once setup is done.
        If _initializing OrElse _browser.CoreWebView2 IsNot Nothing Then Return
        _initializing = True
        Try
            ' Each form gets a fresh user data folder, so cookies from earlier windows or runs are
            ' never reused; it is deleted once the browser has exited and released it.
            Dim root = IO.Path.Combine(AppContext.BaseDirectory, "LoginSessions", Guid.NewGuid().ToString("N"))
            Dim env = Await CoreWebView2Environment.CreateAsync(Nothing, root)
            AddHandler env.BrowserProcessExited, Sub(sender, args) IO.Directory.Delete(root, True)
            Await _browser.EnsureCoreWebView2Async(env)
            ' Together with the next three settings, this keeps credentials out of the browser's
            ' saved data and removes the page's script bridges to the app.
            _browser.CoreWebView2.Settings.IsPasswordAutosaveEnabled = False
            _browser.CoreWebView2.Settings.IsGeneralAutofillEnabled = False
            _browser.CoreWebView2.Settings.AreHostObjectsAllowed = False
            _browser.CoreWebView2.Settings.IsWebMessageEnabled = False
            AddHandler _browser.CoreWebView2.NavigationStarting, Sub(sender, args)
                                                                     Dim address As Uri = Nothing
                                                                     ' Cancels any address that fails to parse, uses a
                                                                     ' scheme other than https, names a different host
                                                                     ' (subdomains too, since the match is exact) or
                                                                     ' gives a non-default port.
                                                                     If Not Uri.TryCreate(args.Uri, UriKind.Absolute, address) OrElse address.Scheme <> "https" OrElse address.Host <> "lanverex.co.za" OrElse Not address.IsDefaultPort Then
                                                                         args.Cancel = True
                                                                         _message.Text = "Please sign in on https://lanverex.co.za. Navigation outside this website is blocked."
                                                                     End If
                                                                 End Sub
            ' Marking pop-ups handled without opening them keeps links from escaping the
            ' navigation filter.
            AddHandler _browser.CoreWebView2.NewWindowRequested, Sub(sender, args) args.Handled = True
            ' Certificate errors cancel the load instead of letting the user proceed.
            AddHandler _browser.CoreWebView2.ServerCertificateErrorDetected, Sub(sender, args) args.Action = CoreWebView2ServerCertificateErrorAction.Cancel
            _browser.CoreWebView2.Navigate(LoginUrl)
        Catch ex As Exception
            _message.Text = "Unable to open website login: " & ex.Message
            HasVerifiedSession = False
        Finally
            _initializing = False
        End Try
    End Function
    Public Async Function VerifyAsync() As Task(Of Boolean)
        Await _verifyLock.WaitAsync()
        ' Captured after the lock is taken, so a reset that happens while this check waits or runs
        ' still voids its result.
        Dim generation = _generation
        Try
            ' Cleared first, so an early return or an exception leaves the property false.
            HasVerifiedSession = False
            If IsDisposed OrElse _browser.CoreWebView2 Is Nothing Then Return False
            Dim cookies = Await _browser.CoreWebView2.CookieManager.GetCookiesAsync(StatusUrl)
            ' A random extra query value, together with the no-cache headers, makes each request
            ' distinct so no cached reply is reused.
            Using request = New HttpRequestMessage(HttpMethod.Get, "https://lanverex.co.za/automation/?q=node/1&hssp_session=1&_hssp_session=" & Guid.NewGuid().ToString("N"))
                request.Headers.CacheControl = New Headers.CacheControlHeaderValue With {.NoCache = True, .NoStore = True}
                request.Headers.Accept.ParseAdd("application/json, text/html")
                ' For example, cookies a=1 and b=2 become "a=1; b=2"; with no cookies, the header
                ' is left out.
                If cookies.Count > 0 Then request.Headers.Add("Cookie", String.Join("; ", cookies.Select(Function(c) c.Name & "=" & c.Value)))
                Using response = Await _client.SendAsync(request)
                    Dim body = Await response.Content.ReadAsStringAsync()
                    ' True only when no reset happened during the request, the form still exists
                    ' and LoginResponse accepts the status, media type and body.
                    HasVerifiedSession = generation = _generation AndAlso Not IsDisposed AndAlso LoginResponse.IsAuthenticated(response.StatusCode, response.Content.Headers.ContentType?.MediaType, body)
                    If Not IsDisposed Then _message.Text = If(HasVerifiedSession, "Login verified. Returning to HSSP Prime…", If(response.StatusCode = Net.HttpStatusCode.NotFound, "Automation website could not be reached (404). Please check the website address.", "Please complete website login. The app unlocks only after the website confirms your session."))
                    Return HasVerifiedSession
                End Using
            End Using
        Catch
            ' Timeouts after ten seconds, network errors and cookie lookup failures all end up
            ' here and report false.
            If Not IsDisposed Then _message.Text = "Login could not be verified. Check the website connection and try again."
            Return False
        Finally
            ' Releasing in Finally keeps an exception from holding the semaphore and blocking
            ' every later check.
            _verifyLock.Release()
        End Try
    End Function
End Class
