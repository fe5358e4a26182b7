Imports System.Net.Http
Imports System.Text.Json

''' <summary>One test for each job of the program, through its own classes.</summary>
Public Class JobTests

    ''' <summary>
    ''' Saved line names are written in the expected file format first: the header
    ''' HSSP_LINE_NAMES_V1, a space, the JSON and a line feed. The form then shows them in the order
    ''' Caps, Num, Scroll, so the three boxes read Pump, Lights, Main Gate.
    ''' </summary>
    <Fact>
    Public Sub StartOpensMainFormWithTheSavedLineNames()
        Ui.UseMessageLoop()
        Directory.CreateDirectory(AppData)
        File.WriteAllText(Path.Combine(AppData, "line-names.txt"),
                          "HSSP_LINE_NAMES_V1 " & JsonSerializer.Serialize(New LineNames With {.Caps = "Pump", .Num = "Lights", .Scroll = "Main Gate"}) & vbLf)
        Using form As New MainForm()
            Assert.Equal({"Pump", "Lights", "Main Gate"}, form._lineNames.Select(Function(box) box.Text))
            ' No codes were saved, so the third line keeps its default off code, line3off.
            Assert.Equal("line3off", form._offCodes(2).Text)
            ' A MainForm created directly, not through OpenUnlockedMainForm, is expected to start
            ' with its first line button disabled.
            Assert.False(form._lineButtons(0).Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' One form signs in and verifies. A second form then restores that session from what the first
    ''' saved, without signing in again.
    ''' </summary>
    <Fact>
    Public Sub WebsiteLoginVerifiesIsRestoredAndIsClearedBySiteLogout()
        Using login As New WebsiteLoginForm()
            SignIn(login)
            Assert.True(Result(login.VerifyAsync()))
            Assert.Equal(User, login.Username)
            Assert.Equal("Publisher", login.RoleSummary)
        End Using
        Using restored As New WebsiteLoginForm()
            Complete(restored.InitializeAsync())
            Assert.True(restored.HasSavedSession)
            Assert.True(Result(restored.VerifyAsync()))
            ' The session ends on the website's side.
            Dim cookie = Result(Browser(restored).CoreWebView2.CookieManager.GetCookiesAsync(WebsiteLoginForm.LoginUrl)).Single()
            ' A separate HttpClient sends the restored session cookie to the logout address, so
            ' the site ends the session without the form taking part. The form finds out only on
            ' its next VerifyAsync.
            Using client As New HttpClient(), request As New HttpRequestMessage(HttpMethod.Get, WebsiteLoginForm.LoginUrl & "/logout")
                request.Headers.Add("Cookie", cookie.Name & "=" & cookie.Value)
                Result(client.SendAsync(request)).Dispose()
            End Using
            ' After the site-side logout, verification fails. The test expects the form to drop
            ' its saved session and the session store to record LoggedOut.
            Assert.False(Result(restored.VerifyAsync()))
            Assert.False(restored.HasSavedSession)
            Assert.True(New LoginSessionStore().Load().LoggedOut)
            ' Signing in again replaces the restored session cookie.
            SignIn(restored)
        End Using
    End Sub

    ''' <summary>
    ''' ClearSession is the app's own logout. The test expects it to end verification at once and to
    ''' persist the logged-out state for later loads.
    ''' </summary>
    <Fact>
    Public Sub LogOutLeavesNoVerifiedSessionAndALoggedOutState()
        Using login As New WebsiteLoginForm()
            SignIn(login)
            login.ClearSession()
            Assert.False(login.HasVerifiedSession)
            Assert.False(Result(login.VerifyAsync()))
        End Using
        Assert.True(New LoginSessionStore().Load().LoggedOut)
    End Sub

    <Fact>
    Public Sub LineButtonSwitchesItsLockAndShowsIt()
        ' Index 1 is the Num line, so clicking it toggles Num Lock. The test reads the real lock
        ' state first, so it passes whether the key starts on or off.
        Using form = OpenUnlockedMainForm()
            Dim wasOn = KeyboardLocks.IsOn(KeyboardLock.NumLock)
            form._lineButtons(1).PerformClick()
            Assert.Equal(Not wasOn, KeyboardLocks.IsOn(KeyboardLock.NumLock))
            Assert.Equal(Not wasOn, form._lineButtons(1).IsOn)
            ' The switch is reported to the line files.
            Dim lineFile = Path.Combine(SiteData, "line2state.txt")
            ' The new state is written as text to line2state.txt. For example, if Num Lock was on,
            ' the click turns it off and the file must read OFF. The file is polled through
            ' WaitFor instead of being read once.
            Assert.True(WaitFor(Function() File.Exists(lineFile) AndAlso File.ReadAllText(lineFile) = If(wasOn, "OFF", "ON")))
        End Using
    End Sub

    <Fact>
    Public Sub TriggerPollerReadsALocalSourceAndBacksOffWhileTheLoginFails()
        Ui.UseMessageLoop()
        Dim file = Path.Combine(TempFolder(), "2r.txt")
        ' ReadCommandAsync trims a local file's text. The leading space and the CRLF are therefore
        ' dropped, and the command arrives as line2on.
        IO.File.WriteAllText(file, " line2on" & vbCrLf)
        Using poller As New TriggerPoller()
            Dim received As String = Nothing, status As String = Nothing, isError As Boolean
            AddHandler poller.CommandReceived, Sub(command) received = command
            AddHandler poller.StatusChanged, Sub(text, failed)
                                                 status = text
                                                 isError = failed
                                             End Sub
            poller.Configure(New TriggerSource With {.Kind = "Local", .Location = file})
            poller.Start()
            Assert.True(WaitFor(Function() received IsNot Nothing))
            Assert.Equal("line2on", received)
            ' VerifySession is swapped only after the first command has arrived. The status that
            ' follows must then report the failed login, with the six-second retry the test
            ' expects.
            poller.VerifySession = Function() Task.FromResult(False)
            Assert.True(WaitFor(Function() isError))
            Assert.Equal("Website login could not be verified. Commands paused; checking again. Retry in 6 seconds.", status)
        End Using
    End Sub

    <Fact>
    Public Sub SavedNamesCodesAndSourceLoadBack()
        Dim file = Path.Combine(TempFolder(), "line-names.txt")
        ' The file already exists, empty, before Save runs, so the test covers overwriting an
        ' existing file.
        IO.File.WriteAllText(file, "")
        Dim names As New LineNames With {.Caps = "Pump", .Num = "Lights", .Scroll = "Main Gate",
                                         .Codes = New TriggerCodes With {.NumOn = "lights-on"},
                                         .Source = New TriggerSource With {.Kind = "Local", .Location = "/tmp/2r.txt"}}
        LineNameStore.Save(file, names)
        Dim loaded = LineNameStore.Load(file)
        Assert.Equal({"Pump", "Lights", "Main Gate"}, {loaded.Caps, loaded.Num, loaded.Scroll})
        ' Comparing every code value checks two things at once: the changed NumOn survives the
        ' round trip, and the other codes keep their defaults.
        Assert.Equal(names.Codes.Values(), loaded.Codes.Values())
        Assert.Equal("Local", loaded.Source.Kind)
        Assert.Equal("/tmp/2r.txt", loaded.Source.Location)
    End Sub

    ''' <summary>
    ''' Only the Scroll line is named, Main Gate. The gate timer window's title is expected to
    ''' combine that name with "Gate timer".
    ''' </summary>
    <Fact>
    Public Sub TriggeredGateNamedScrollLockLineOpensTheGateTimer()
        Directory.CreateDirectory(AppData)
        File.WriteAllText(Path.Combine(AppData, "line-names.txt"),
                          "HSSP_LINE_NAMES_V1 " & JsonSerializer.Serialize(New LineNames With {.Scroll = "Main Gate"}) & vbLf)
        Using form = OpenUnlockedMainForm()
            Dim opening = Not KeyboardLocks.IsOn(KeyboardLock.ScrollLock)
            ' The code arrives through the default web trigger file, polled every 3 seconds.
            Dim trigger = Path.Combine(SiteData, "2r.txt")
            ' The command sent is chosen from the current Scroll Lock state, so it always flips
            ' the lock. Opening means the lock turns on.
            File.WriteAllText(trigger, If(opening, "line3on", "line3off"))
            Try
                Assert.True(WaitFor(Function() form.OwnedForms.OfType(Of GateProgressForm)().Any()))
            Finally
                ' Restoring idle keeps the shared trigger file from firing line3 again once this
                ' test ends.
                File.WriteAllText(trigger, "idle")
            End Try
            Assert.Equal(opening, KeyboardLocks.IsOn(KeyboardLock.ScrollLock))
            Dim gate = form.OwnedForms.OfType(Of GateProgressForm)().Single()
            Assert.Equal("Main Gate · Gate timer", gate.Text)
            Assert.Contains(If(opening, "Opening", "Closing"), gate.Controls.OfType(Of Label)().First().Text)
        End Using
    End Sub

    <Fact>
    Public Sub ReportsReachTheWebsiteAndTheLineFiles()
        Using login As New WebsiteLoginForm()
            SignIn(login)
            ' A fresh GUID makes the device name unique, so the log line matched below can only
            ' come from this run.
            Dim device = "test-" & Guid.NewGuid().ToString("N")
            Assert.Equal($"Keyboard states and line names reported as {User}.",
                         Result(login.PublishKeyboardAsync(device, True, False, True, "2026-12-16T00:00:00Z", "", New LineNames(), Function() True, Nothing)))
            Assert.Contains(File.ReadLines(Path.Combine(SiteData, "live-reports.log")),
                            Function(line) line.Contains(device) AndAlso line.Contains("""scroll"":""ON"""))
        End Using
        Dim results = Result(StatusReporter.PublishAsync(False, True, True))
        Assert.Equal(3, results.Count)
        Assert.Equal({"OFF", "ON", "ON"}, {1, 2, 3}.Select(Function(n) File.ReadAllText(Path.Combine(SiteData, $"line{n}state.txt"))))
    End Sub

    <Fact>
    Public Sub TrialReservesFifteenSecondStepsAndStopsAtTheLimit()
        Dim folder = TempFolder()
        Dim seconds = 0.0
        Dim same = Function(data As Byte()) data
        ' The clock is the variable seconds, and both byte transforms return their input
        ' unchanged, so trial.dat holds plain JSON.
        Using trial As New TrialSession(folder, Function() seconds, same, same)
            Assert.True(trial.EnsureAllowed())
            seconds = 20
            Assert.True(trial.EnsureAllowed())
            ' At 20 elapsed seconds, two steps of 15 are reserved, so the stored ReservedSeconds
            ' is 30. Remaining counts from the actual 20 seconds, not the 30 reserved.
            Assert.Equal(30, JsonSerializer.Deserialize(Of TrialRecord)(File.ReadAllBytes(Path.Combine(folder, "trial.dat"))).ReservedSeconds)
            Assert.Equal(TrialSession.LimitSeconds - 20, trial.Remaining.TotalSeconds)
            seconds = TrialSession.LimitSeconds
            ' Once elapsed time reaches LimitSeconds, EnsureAllowed refuses and Remaining is zero.
            Assert.False(trial.EnsureAllowed())
            Assert.Equal(TimeSpan.Zero, trial.Remaining)
        End Using
    End Sub

    <Fact>
    Public Sub ActivationIsRefusedWithoutAVendorSignature()
        Dim folder = TempFolder()
        Dim license As New SubscriptionLicense(folder)
        Dim file = Path.Combine(folder, "activation.json")
        ' The payload names this device, tier 3 and an expiry 30 days ahead. Only the signature,
        ' 256 bytes not produced by the vendor, should cause the refusal.
        Dim payload = JsonSerializer.SerializeToUtf8Bytes(New SubscriptionGrant With {.Tier = 3, .Product = "HSSPPrime", .DeviceId = license.DeviceId, .ExpiresUtc = DateTimeOffset.UtcNow.AddDays(30)})
        IO.File.WriteAllText(file, JsonSerializer.Serialize(New SignedActivation With {.Payload = Convert.ToBase64String(payload), .Signature = Convert.ToBase64String(New Byte(255) {})}))
        Assert.Throws(Of ArgumentException)(Sub() license.ImportFile(file))
        Assert.Equal(0, license.ThemeTier)
        Assert.False(license.HasInstalledActivation)
        ' Syncing through a signed-in login is expected to leave tier 0 and no installed
        ' activation either.
        Using login As New WebsiteLoginForm()
            SignIn(login)
            Complete(login.SyncActivationAsync(license))
            Assert.Equal(0, login.ActiveTier(license))
            Assert.False(license.HasInstalledActivation)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionSettingsKeepTheAddressAndTheEncryptedToken()
        ' The token is stored as the Base64 text of its DPAPI-protected bytes, so the plain value
        ' never appears in settings.json. Decrypting works only for the same Windows user.
        SettingsStore.Save(New AppSettings With {.BaseUrl = "https://keypad.example/site", .ProtectedDeviceToken = SettingsStore.EncryptToken("device-secret")})
        Dim loaded = SettingsStore.Load()
        Assert.Equal("https://keypad.example/site", loaded.BaseUrl)
        Assert.DoesNotContain("device-secret", File.ReadAllText(Path.Combine(AppData, "settings.json")))
        Assert.Equal("device-secret", SettingsStore.DecryptToken(loaded.ProtectedDeviceToken))
    End Sub
End Class
