' Hosts an embedded WebView2 browser where the user signs in to the automation website. Sign-in is
' confirmed by sending the browser's cookies through a separate HttpClient and reading the status
' page's answer. Initialization creates the browser profile, restores saved cookies and opens the
' login page. While the form is visible, a timer calls VerifyAsync until it succeeds, then closes
' the dialog with OK. A verified answer fills the username, role and publish fields behind the
' public properties, and PublishKeyboardAsync and SyncActivationAsync send the same cookies on
' their own requests. A generation counter bumped by ClearSession lets awaited requests detect a
' logout that happened while they waited.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core

Partial Friend NotInheritable Class WebsiteLoginForm

    Public Const LoginUrl As String = "https://lanverex.example/automation/?q=user"
    Private Const StatusUrl As String = "https://lanverex.example/automation/?q=node/1&hssp_session=1&hssp_identity=1"
    ''' <summary>
    ''' Redirects are not followed and the handler keeps no cookie container, so each request
    ''' carries only the Cookie header built here from the browser's store. A redirect comes back as
    ''' its own status code. A request that exceeds the ten-second timeout throws, and the callers
    ''' that wrap it in Try/Catch handle that.
    ''' </summary>
    Private ReadOnly _client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .UseCookies = False}) With {.Timeout = TimeSpan.FromSeconds(10)}
    ''' <summary>
    ''' One slot, so VerifyAsync and PublishKeyboardAsync never overlap. Both release it in Finally,
    ''' and only after the wait has succeeded.
    ''' </summary>
    Private ReadOnly _verifyLock As New Threading.SemaphoreSlim(1, 1)
    Private ReadOnly _sessionStore As New LoginSessionStore(Nothing)
    ''' <summary>
    ''' Cached InitializeCoreAsync task shared by every caller of InitializeAsync.
    ''' </summary>
    Private _initialization As Task
    Private _explicitlyLoggedOut As Boolean
    Private _loginInteractive As Boolean
    Private _hasSavedSession As Boolean
    Private _initializing As Boolean
    Private _initialized As Boolean
    Private _checking As Boolean
    ''' <summary>
    ''' Bumped only by ClearSession. Async methods capture it before awaiting and drop their results
    ''' if it has changed, so a logout during a request cannot be overwritten by that request's
    ''' answer.
    ''' </summary>
    Private _generation As Integer
    Private _username As String = ""
    Private _administrator As Boolean
    Private _canPublish As Boolean
    Private _reportToken As String = ""
    Private _roleSummary As String = ""

    Public ReadOnly Property HasSavedSession As Boolean
        Get
            Return _hasSavedSession
        End Get
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property HasVerifiedSession As Boolean
    Public ReadOnly Property Username As String
        Get
            Return _username
        End Get
    End Property

    ''' <summary>
    ''' These properties and RoleSummary are gated on HasVerifiedSession, so the last verified
    ''' values stay hidden once verification fails or ClearSession runs, even though the backing
    ''' fields are not all cleared.
    ''' </summary>
    Public ReadOnly Property CanPublish As Boolean
        Get
            Return HasVerifiedSession AndAlso _canPublish
        End Get
    End Property

    Public ReadOnly Property RoleSummary As String
        Get
            Return If(HasVerifiedSession, _roleSummary, "Not verified")
        End Get
    End Property

    Public ReadOnly Property IsAdministrator As Boolean
        Get
            Return HasVerifiedSession AndAlso _administrator
        End Get
    End Property

    Public Event WakeRequested()
    ' One fresh automatic desktop presence report per desktop attempt.
    Private ReadOnly runId As String = Guid.NewGuid.ToString("N")
    ''' <summary>
    ''' Username for which a license was last installed by SyncActivationAsync; empty means no
    ''' trusted install.
    ''' </summary>
    Private grantOwner As String = ""
    ''' <summary>
    ''' Throttle for SyncActivationAsync. MinValue after ClearSession lets the next sync run at
    ''' once.
    ''' </summary>
    Private nextLicenseCheck As DateTimeOffset

    ' Trust exactly the user Account proven by this session; stale licenses become free.
    Public Function ActiveTier(license As SubscriptionLicense) As Integer
        ' Returns tier 0 unless the current verified user is the one the license was installed
        ' for. For example, a license installed while "alice" was verified gives 0 once the
        ' session verifies as "bob", until a sync completes for bob.
        If Not HasVerifiedSession OrElse grantOwner = "" OrElse grantOwner <> Username Then Return 0
        Return license.ThemeTier
    End Function

    ''' <summary>
    ''' Showing the form starts initialization, visibility drives the polling timer, and each tick
    ''' tries verification.
    ''' </summary>
    Public Sub New()
        Me.Text = "HSSP Prime — Log in to lanverex.example"
        ClientSize = New Size(1000, 740)
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.FromArgb(4, 20, 35)
        ForeColor = Color.White
        Font = New Font("Segoe UI", 10.0!)
        Controls.Add(_browser)
        Controls.Add(_message)
        AddHandler Shown, AddressOf CreateAndVerifyAsync
        AddHandler VisibleChanged, AddressOf PauseWhenDismissed
        AddHandler _timer.Tick, AddressOf CheckIfChangedAsync
    End Sub

    ''' <summary>
    ''' Concurrent callers get the same task. A finished task that did not set _initialized (its
    ''' failure was caught) is replaced, so a later call retries.
    ''' </summary>
    Public Function InitializeAsync() As Task
        If _initialization Is Nothing OrElse (_initialization.IsCompleted AndAlso Not _initialized) Then
            _initialization = InitializeCoreAsync()
        End If
        Return _initialization
    End Function

    ''' <summary>
    ''' Runs after the WebView2 core exists and before the first navigation. With no stored state,
    ''' the profile's own cookies are left untouched. Otherwise all browser cookies are wiped, so
    ''' only the store's cookies remain.
    ''' </summary>
    Private Sub RestoreCookies()
        Dim state = _sessionStore.Load()
        If state Is Nothing Then Return
        _explicitlyLoggedOut = state.LoggedOut
        _hasSavedSession = Not state.LoggedOut
        Dim manager = _browser.CoreWebView2.CookieManager
        manager.DeleteAllCookies()
        If state.LoggedOut Then Return
        Try
            For Each saved In _sessionStore.ReadCookies(state)
                ' Keeps only cookies whose domain, minus leading dots, is the site host and that
                ' are session cookies or not yet expired. A ".host" cookie that expired yesterday
                ' is skipped.
                If saved.Domain IsNot Nothing AndAlso saved.Domain.TrimStart("."c) = "lanverex.example" AndAlso
                   (saved.IsSession OrElse saved.Expires.ToUniversalTime() > DateTime.UtcNow) Then
                    Dim cookie = manager.CreateCookie(saved.Name, saved.Value, saved.Domain, saved.Path)
                    ' Session cookies get Date.MinValue instead of their saved expiry.
                    cookie.Expires = If(saved.IsSession, Date.MinValue, saved.Expires)
                    cookie.IsHttpOnly = saved.HttpOnly
                    cookie.IsSecure = saved.Secure
                    ' SameSite is stored as an integer and cast back to the WebView2 enum.
                    cookie.SameSite = CType(saved.SameSite, CoreWebView2CookieSameSiteKind)
                    manager.AddOrUpdateCookie(cookie)
                End If
            Next
        Catch
            ' A corrupt or incompatible saved session is never trusted.
            manager.DeleteAllCookies()
            ' Records the failure as a logout, so VerifyAsync refuses until the user opens the
            ' form and signs in again.
            _sessionStore.SaveLoggedOut()
            _explicitlyLoggedOut = True
            _hasSavedSession = False
        End Try
    End Sub

    ''' <summary>
    ''' Called by VerifyAsync with the exact cookies that produced a verified answer. Only site-host
    ''' cookies are handed to the store.
    ''' </summary>
    Private Sub PersistVerifiedCookies(cookies As List(Of CoreWebView2Cookie))
        Dim saved As New List(Of SavedLoginCookie)
        For Each cookie In cookies
            If cookie.Domain.TrimStart("."c) = "lanverex.example" Then
                saved.Add(New SavedLoginCookie With {
                                .Name = cookie.Name, .Value = cookie.Value,
                                .Domain = cookie.Domain, .Path = cookie.Path,
                                .Expires = cookie.Expires, .IsSession = cookie.IsSession,
                                .HttpOnly = cookie.IsHttpOnly, .Secure = cookie.IsSecure,
                                .SameSite = CInt(cookie.SameSite)})
            End If
        Next
        _sessionStore.SaveVerified(saved)
        _hasSavedSession = True
    End Sub

    ''' <summary>
    ''' Drops license ownership and the sync throttle. It bumps the generation so in-flight requests
    ''' discard their results, and records an explicit logout. When the browser exists, its cookies
    ''' are wiped and it returns to the login page.
    ''' </summary>
    Public Sub ClearSession()
        grantOwner = ""
        nextLicenseCheck = DateTimeOffset.MinValue
        _sessionStore.SaveLoggedOut()
        _generation += 1
        _explicitlyLoggedOut = True
        _hasSavedSession = False
        _loginInteractive = False
        HasVerifiedSession = False
        _administrator = False
        If _browser.CoreWebView2 IsNot Nothing Then
            _browser.CoreWebView2.CookieManager.DeleteAllCookies()
            _browser.CoreWebView2.Navigate(LoginUrl)
        End If
    End Sub

    ''' <summary>
    ''' Showing the form marks login as interactive, so VerifyAsync proceeds even after an explicit
    ''' logout. Hiding it stops polling.
    ''' </summary>
    Private Sub PauseWhenDismissed()
        If Visible Then
            _loginInteractive = True
            _timer.Start()
        Else
            _timer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Allows only absolute https URLs on the site host at the default port. For example, http,
    ''' another host or port 8443 is cancelled with a message.
    ''' </summary>
    Private Sub LimitNavigation(sender As Object, args As CoreWebView2NavigationStartingEventArgs)
        Dim target As Uri = Nothing
        If Not Uri.TryCreate(args.Uri, UriKind.Absolute, target) OrElse target.Scheme <> "https" OrElse target.Host <> "lanverex.example" OrElse Not target.IsDefaultPort Then
            args.Cancel = True
            _message.Text = "Please sign in on https://lanverex.example. Navigation outside this website is blocked."
        End If
    End Sub

    ' Publish this current keyboard state using the user's signed-in website panel session.
    Public Async Function PublishKeyboardAsync(device As String, caps As Boolean, num As Boolean, scroll As Boolean, observed As String, triggerObserved As String, names As LineNames, allowed As Func(Of Boolean), cancellation As Threading.CancellationToken, Optional namesOnly As Boolean = False) As Task(Of String)
        ' The wait sits outside Try, so a cancelled wait throws to the caller without releasing a
        ' slot it never took.
        Await _verifyLock.WaitAsync(cancellation)
        Try
            Dim generation = _generation
            ' The report token comes from the last successful verification; empty means publishing
            ' was not granted.
            If Not CanPublish OrElse Not allowed() OrElse _reportToken.Length = 0 Then Return "Website role does not permit keypad-state reporting."
            Dim cookies = Await _browser.CoreWebView2.CookieManager.GetCookiesAsync(StatusUrl)
            ' Re-checked after the await, because a logout or a revoked permission may have
            ' happened while cookies were read.
            If generation <> _generation OrElse Not CanPublish OrElse Not allowed() Then Return "Reporting stopped."
            ' The decision is pinned to the verified user Account in WebsiteLoginForm._username and never to the returned payload.
            Dim fields As New Dictionary(Of String, String) From {
                {"hssp_live_post", "1"}, {"hssp_live_token", _reportToken}, {"device", device},
                {"caps_name", names.Caps}, {"num_name", names.Num}, {"scroll_name", names.Scroll},
                {"hssp_names_only", If(namesOnly, "1", "0")},
                {"caps", If(caps, "ON", "OFF")}, {"num", If(num, "ON", "OFF")}, {"scroll", If(scroll, "ON", "OFF")},
                {"observed_utc", observed}, {"trigger_observed_utc", triggerObserved}}
            Using request As New HttpRequestMessage(HttpMethod.Post, "https://lanverex.example/automation/?q=node/1")
                ' Cookies read for the status URL are reused for this post to the same site path.
                request.Headers.Add("Cookie", String.Join("; ", cookies.Select(Function(c) $"{c.Name}={c.Value}")))
                request.Content = New FormUrlEncodedContent(fields)
                Using response = Await _client.SendAsync(request, cancellation)
                    Dim body = Await response.Content.ReadAsStringAsync()
                    ' Checked before the status code, so a response that arrives after
                    ' ClearSession is reported only as a session change.
                    If generation <> _generation OrElse IsDisposed Then Return "Session changed while reporting."
                    If Not response.IsSuccessStatusCode Then Return $"Live report rejected (HTTP {CInt(response.StatusCode)})."
                    Using document As JsonDocument = JsonDocument.Parse(body)
                        ' A missing "ok" property or a non-JSON body throws and falls to the Catch
                        ' message, as does cancellation during the send.
                        Dim success = document.RootElement.GetProperty("ok")
                        If Not success.ValueKind = JsonValueKind.True Then Return "Live report not accepted."
                        Return $"{If(namesOnly, "Line names synced as ", "Keyboard states and line names reported as ")}{Username}."
                    End Using
                End Using
            End Using
        Catch
            Return "Reporting unavailable; already-published state remains protected while reachable."
        Finally
            _verifyLock.Release()
        End Try
    End Function

    ' Requests and installs a signed license for this identity and device.
    Public Async Function SyncActivationAsync(license As SubscriptionLicense) As Task
        ' nextLicenseCheck is set before any await, so a second call in the same minute returns
        ' early even while the first is still pending.
        If Not HasVerifiedSession OrElse DateTimeOffset.UtcNow < nextLicenseCheck Then Return
        nextLicenseCheck = DateTimeOffset.UtcNow.AddMinutes(1)
        Dim generation = _generation
        Dim cookies = Await _browser.CoreWebView2.CookieManager.GetCookiesAsync("https://lanverex.example/automation/hssp-activation.php")
        Dim cookie = String.Join("; ", cookies.Select(Function(c) c.Name & "=" & c.Value))
        ' First request fetches a one-use token; a non-success status ends the sync without
        ' touching ownership. Exceptions from these requests or from JSON parsing are not caught
        ' in this method.
        Using offer As New HttpRequestMessage(HttpMethod.Get, "https://lanverex.example/automation/hssp-activation.php?token=1")
            offer.Headers.Add("Cookie", cookie)
            Using response = Await _client.SendAsync(offer)
                If Not response.IsSuccessStatusCode Then Return
                Dim token As String
                Using json = JsonDocument.Parse(Await response.Content.ReadAsStringAsync())
                    token = json.RootElement.GetProperty("token").GetString()
                End Using
                ' Second request sends the token with the license's machine and device ids and
                ' this run's id.
                Using request As New HttpRequestMessage(HttpMethod.Post, "https://lanverex.example/automation/hssp-activation.php")
                    request.Headers.Add("Cookie", cookie)
                    request.Content = New FormUrlEncodedContent({
                        New System.Collections.Generic.KeyValuePair(Of String, String)("token", token),
                        New System.Collections.Generic.KeyValuePair(Of String, String)("pc", license.MachineId),
                        New System.Collections.Generic.KeyValuePair(Of String, String)("account", license.DeviceId),
                        New System.Collections.Generic.KeyValuePair(Of String, String)("run", runId)})
                    Using result = Await _client.SendAsync(request)
                        If Not result.IsSuccessStatusCode Then
                            ' Explicit transport denial is the only automatic revocation;
                            ' reconnecting/skew handling fails offline and does not lock.
                            If generation = _generation Then grantOwner = ""
                            Return
                        End If
                        Dim body = Await result.Content.ReadAsStringAsync()
                        ' Installs only if no logout intervened, the session is still verified and
                        ' the form is alive. Ownership then passes to the current username, which
                        ' ActiveTier requires.
                        If generation = _generation AndAlso HasVerifiedSession AndAlso Not IsDisposed Then
                            license.InstallJson(body)
                            grantOwner = Username
                            ' Explicitly requested one-time desktop wake.
                            If result.Headers.Contains("X-HSSP-Wake") AndAlso ActiveTier(license) > 0 Then RaiseEvent WakeRequested()
                        End If
                    End Using
                End Using
            End Using
        End Using
    End Function

    Private Async Function InitializeCoreAsync() As Task
        If _initialized Then Return
        _initializing = True
        Try
            ' Per-user profile folder, so browser cookies persist between runs alongside the
            ' separately saved session.
            Dim profile = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "HSSPPrime", "LoginSessions", "Default")
            IO.Directory.CreateDirectory(profile)
            Dim webEnvironment = Await CoreWebView2Environment.CreateAsync(Nothing, profile, Nothing)
            ' Reading Handle forces the control's window handle to exist before the WebView2 core
            ' is attached.
            Dim handle = _browser.Handle
            Await _browser.EnsureCoreWebView2Async(webEnvironment)
            ' Must follow EnsureCoreWebView2Async, which supplies the CookieManager, and precede
            ' Navigate, so the first page load carries restored cookies.
            RestoreCookies()
            _browser.CoreWebView2.Settings.IsPasswordAutosaveEnabled = False
            _browser.CoreWebView2.Settings.IsGeneralAutofillEnabled = False
            _browser.CoreWebView2.Settings.AreHostObjectsAllowed = False
            _browser.CoreWebView2.Settings.IsWebMessageEnabled = False
            AddHandler _browser.CoreWebView2.NavigationStarting, AddressOf LimitNavigation
            ' New-window requests are marked handled, so pop-ups do not open.
            AddHandler _browser.CoreWebView2.NewWindowRequested, Sub(sender, args) args.Handled = True
            ' Certificate errors always cancel the load rather than prompt.
            AddHandler _browser.CoreWebView2.ServerCertificateErrorDetected, Sub(sender, args) args.Action = CoreWebView2ServerCertificateErrorAction.Cancel
            ' Set before navigating; on any earlier failure it stays False, so InitializeAsync
            ' will retry.
            _initialized = True
            _browser.CoreWebView2.Navigate(LoginUrl)
        Catch ex As Exception
            _message.Text = "Unable to open website login: " & ex.Message
            HasVerifiedSession = False
            _administrator = False
        Finally
            _initializing = False
        End Try
    End Function

    Public Async Function VerifyAsync() As Task(Of Boolean)
        Await _verifyLock.WaitAsync()
        Try
            Dim generation = _generation
            ' Refuses when disposed, not yet initialized, or explicitly logged out without the
            ' form having been shown since.
            If IsDisposed OrElse Not _initialized OrElse (_explicitlyLoggedOut AndAlso Not _loginInteractive) Then
                HasVerifiedSession = False
                _administrator = False
                Return False
            End If
            Dim cookies = Await _browser.CoreWebView2.CookieManager.GetCookiesAsync(StatusUrl)
            ' A fresh GUID query value plus no-cache headers keeps a cached status answer from
            ' being mistaken for a live one.
            Using request As New HttpRequestMessage(HttpMethod.Get, $"{StatusUrl}&_hssp_session={Guid.NewGuid:N}")
                request.Headers.CacheControl = New CacheControlHeaderValue With {.NoCache = True, .NoStore = True}
                request.Headers.Accept.ParseAdd("application/json, text/html")
                If cookies.Count > 0 Then request.Headers.Add("Cookie", String.Join("; ", cookies.Select(Function(c) c.Name & "=" & c.Value)))
                Using response = Await _client.SendAsync(request)
                    Dim body = Await response.Content.ReadAsStringAsync()
                    ' Verified only if no logout intervened, the form is alive and LoginResponse
                    ' accepts the status, media type and body together.
                    HasVerifiedSession = generation = _generation AndAlso Not IsDisposed AndAlso LoginResponse.IsAuthenticated(response.StatusCode, response.Content.Headers.ContentType?.MediaType, body)
                    If generation <> _generation OrElse IsDisposed Then Return False
                    _canPublish = HasVerifiedSession AndAlso LoginResponse.CanPublish(body)
                    ' Each derived field is read from the body only when permitted and is
                    ' otherwise emptied, so values from a previous user do not survive.
                    _reportToken = If(_canPublish, LoginResponse.ReadField(body, "report_token"), "")
                    _roleSummary = If(HasVerifiedSession, LoginResponse.ReadField(body, "role_summary"), "")
                    _administrator = HasVerifiedSession AndAlso LoginResponse.IsAdministrator(body)
                    _username = If(HasVerifiedSession, LoginResponse.ReadUsername(body), "")
                    If HasVerifiedSession Then
                        PersistVerifiedCookies(cookies)
                        _explicitlyLoggedOut = False
                        _loginInteractive = False
                    ElseIf response.IsSuccessStatusCode AndAlso body.Trim = "0" Then
                        _sessionStore.SaveLoggedOut()
                        _explicitlyLoggedOut = True
                        _hasSavedSession = False
                    End If
                    If Not IsDisposed Then _message.Text = If(HasVerifiedSession, "Login verified. Returning to HSSP Prime…",
                                                      If(response.StatusCode = HttpStatusCode.NotFound, "Automation website could not be reached (404). Please check the website address.",
                                                         "Please complete website login. The app unlocks only after the website confirms your session."))
                    Return HasVerifiedSession
                End Using
            End Using
        Catch
            ' Network errors, timeouts and parse failures clear verification but keep the saved
            ' login for a later retry.
            HasVerifiedSession = False
            _administrator = False
            If Not IsDisposed Then _message.Text = "Website verification unavailable. Your saved login has not been deleted; reconnect to verify."
            Return False
        Finally
            _verifyLock.Release()
        End Try
    End Function

    Private Async Sub CreateAndVerifyAsync()
        ' Only initializes; verification happens on the timer ticks that start once the form is
        ' visible.
        Await InitializeAsync()
    End Sub

    Private Async Sub CheckIfChangedAsync()
        ' An Async Sub returns to the timer at its first await, so this flag stops ticks from
        ' stacking up behind a slow verification.
        If _checking OrElse Not Visible Then Return
        _checking = True
        Try
            If Await VerifyAsync() Then
                ' OK tells the ShowDialog caller that sign-in succeeded; hiding also stops the
                ' timer through PauseWhenDismissed.
                DialogResult = DialogResult.OK
                Hide()
            End If
        Finally
            _checking = False
        End Try
    End Sub
End Class
