Imports System.IO
Imports System.Threading

''' <summary>
''' The dashboard: the three line switches with their names and trigger codes, trigger polling,
''' the website login, the trial and the subscription.
''' </summary>
Partial Friend NotInheritable Class MainForm
    ''' <summary>
    ''' NamesPath sits in the same LocalApplicationData HSSPPrime folder as the diagnostics log.
    ''' LineNameStore appends a new record on every save, so this file grows and is never rewritten.
    ''' </summary>
    Private Shared ReadOnly NamesPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "HSSPPrime", "line-names.txt")
    ''' <summary>
    ''' Index i here matches row i of the line controls and the Caps, Num, Scroll order used
    ''' everywhere in this class. Each button's Tag holds its lock so that SwitchLine can tell which
    ''' key to toggle.
    ''' </summary>
    Private Shared ReadOnly Locks As KeyboardLock() = {KeyboardLock.CapsLock, KeyboardLock.NumLock, KeyboardLock.ScrollLock}
    Private ReadOnly _login As New WebsiteLoginForm()
    ''' <summary>
    ''' The trial is created paused, and only RefreshState starts or pauses it after that.
    ''' </summary>
    Private ReadOnly _trial As New TrialSession(startImmediately:=False)
    Private ReadOnly _license As New SubscriptionLicense()
    Private ReadOnly _poller As New TriggerPoller()
    ''' <summary>
    ''' Every Report call takes its token from this one source, so cancelling it would affect all
    ''' publishes in flight.
    ''' </summary>
    Private ReadOnly _reports As New CancellationTokenSource()
    ''' <summary>
    ''' Set by Load at startup and replaced only in SaveNames, after Save has accepted the new set.
    ''' </summary>
    Private _names As LineNames

    Public Sub New()
        Text = "HSSP Prime"
        ClientSize = New Size(800, 544)
        StartPosition = FormStartPosition.CenterScreen
        BackColor = Color.FromArgb(4, 20, 35)
        ForeColor = Color.White
        Font = New Font("Segoe UI", 10.0!)
        Dim caption = Function(text As String, x As Integer, y As Integer) New Label With {.Text = text, .Location = New Point(x, y), .AutoSize = True, .BackColor = Color.Transparent}
        Dim titles = {"Line 1 · Caps Lock", "Line 2 · Num Lock", "Line 3 · Scroll Lock"}
        For i = 0 To 2
            _lineNames(i) = New TextBox With {.Bounds = New Rectangle(12, 50, 220, 27)}
            _onCodes(i) = New TextBox With {.Bounds = New Rectangle(250, 50, 150, 27)}
            _offCodes(i) = New TextBox With {.Bounds = New Rectangle(420, 50, 150, 27)}
            ' The buttons start disabled, and RefreshState enables them once Allowed returns True.
            _lineButtons(i) = New StateTriggerButton With {.Bounds = New Rectangle(626, 18, 120, 50), .Tag = Locks(i), .Enabled = False}
            AddHandler _lineButtons(i).Click, AddressOf SwitchLine
            ' Each row is 88 px high and is placed 100 px below the one before it. For example,
            ' row 2 starts at y = 16 + 200 = 216. The child bounds above are relative to the row.
            Dim row As New GlassPanel With {.Bounds = New Rectangle(16, 16 + i * 100, 768, 88)}
            row.Controls.AddRange({caption(titles(i), 12, 6), caption("Name", 12, 30), caption("ON code", 250, 30), caption("OFF code", 420, 30),
                                   _lineNames(i), _onCodes(i), _offCodes(i), _lineButtons(i)})
            Controls.Add(row)
        Next
        _sourceKind.Items.AddRange({"Local", "Web"})
        Controls.AddRange({caption("Trigger source", 16, 327), _sourceKind, _sourceLocation,
                           _saveNames, _polling, _loginButton, _importActivation, _connection,
                           _account, _trialStatus, _pollStatus, _reportStatus})

        ' GetDirectoryName of NamesPath is the HSSPPrime folder.
        Directory.CreateDirectory(Path.GetDirectoryName(NamesPath))
        ' Load and Save need the file, so the first start creates it empty.
        If Not File.Exists(NamesPath) Then File.Create(NamesPath).Dispose()
        ' The order matters here. The names are loaded and shown first. ReadLocks then copies the
        ' real keyboard state into the buttons, and RefreshState finally sets access, trial and
        ' theme from that state.
        _names = LineNameStore.Load(NamesPath)
        ShowNames()
        ReadLocks()
        RefreshState()

        ' Login starts on Shown rather than here, so the form is already visible and can own the
        ' login dialog.
        AddHandler Shown, AddressOf StartAsync
        AddHandler _timer.Tick, AddressOf Tick
        AddHandler _poller.CommandReceived, AddressOf RunCommand
        AddHandler _poller.StatusChanged, Sub(status, isError)
                                              _pollStatus.Text = status
                                              _pollStatus.ForeColor = If(isError, Color.Orange, Color.White)
                                          End Sub
        AddHandler _login.WakeRequested, Sub()
                                             If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
                                             Activate()
                                         End Sub
        AddHandler _saveNames.Click, AddressOf SaveNames
        AddHandler _polling.Click, Sub() If _poller.IsRunning Then _poller.Stop() Else _poller.Start()
        AddHandler _loginButton.Click, AddressOf LoginOrLogOut
        AddHandler _importActivation.Click, AddressOf ImportActivation
        AddHandler _connection.Click, Sub()
                                          ' Settings are loaded fresh each time the dialog opens.
                                          Using dialog As New ConnectionSettingsForm(SettingsStore.Load())
                                              dialog.ShowDialog(Me)
                                          End Using
                                      End Sub
        _timer.Start()
    End Sub

    Private Function Allowed() As Boolean
        ' Short-circuiting means EnsureAllowed is called only when there is a verified login and
        ' no tier above 0.
        Return _login.HasVerifiedSession AndAlso (_login.ActiveTier(_license) > 0 OrElse _trial.EnsureAllowed())
    End Function

    Private Sub ShowNames()
        ' Line i reads its ON code at index 2i and its OFF code at 2i+1. For example, Scroll (i =
        ' 2) uses entries 4 and 5.
        Dim codes = _names.Codes.Values()
        For i = 0 To 2
            _lineNames(i).Text = {_names.Caps, _names.Num, _names.Scroll}(i)
            ' Values() lists each line's codes as an on/off pair.
            _onCodes(i).Text = codes(i * 2)
            _offCodes(i).Text = codes(i * 2 + 1)
        Next
        _sourceKind.SelectedItem = _names.Source.Kind
        _sourceLocation.Text = _names.Source.Location
    End Sub

    Private Async Sub StartAsync(sender As Object, e As EventArgs)
        Await _login.InitializeAsync()
        ' A saved login that verifies unlocks the window without showing the login window.
        If Not Await _login.VerifyAsync() Then _login.ShowDialog(Me)
        ' Polling starts only after a saved login verified or the login dialog produced a verified
        ' session.
        If _login.HasVerifiedSession Then StartPolling()
        RefreshState()
    End Sub

    ''' <summary>The steps after a verified login.</summary>
    Private Sub StartPolling()
        ' The poller gets VerifyAsync as a delegate, so it can check the session again by itself.
        _poller.VerifySession = AddressOf _login.VerifyAsync
        ' Configure runs before Start, so the poller uses the saved trigger source.
        _poller.Configure(_names.Source)
        _poller.Start()
    End Sub

    Private Sub LoginOrLogOut(sender As Object, e As EventArgs)
        If _login.HasVerifiedSession Then
            ' Polling stops before the session is cleared.
            _poller.Stop()
            _login.ClearSession()
        Else
            _login.ShowDialog(Me)
            If _login.HasVerifiedSession Then StartPolling()
        End If
        RefreshState()
    End Sub

    Private Async Sub Tick(sender As Object, e As EventArgs)
        ' A change made on the keyboard shows and is reported.
        If ReadLocks() Then Report("")
        RefreshState()
        Try
            ' Any exception from the sync is swallowed so that this Async Sub does not fail. The
            ' timer simply calls Tick again.
            Await _login.SyncActivationAsync(_license)
        Catch ex As Exception
            ' Offline: the next try comes a minute later.
        End Try
    End Sub

    ''' <summary>Trial, tier, account and theme; the line buttons work only while allowed.</summary>
    Private Sub RefreshState()
        Dim tier = _login.ActiveTier(_license)
        ' The trial counts only while a verified login has no subscription tier.
        If _login.HasVerifiedSession AndAlso tier = 0 Then _trial.Start() Else _trial.Pause()
        ' Allowed is evaluated after the trial was started or paused, so EnsureAllowed sees the
        ' current trial state.
        Dim isAllowed = Allowed()
        For Each button In _lineButtons
            button.Enabled = isAllowed
        Next
        _loginButton.Text = If(_login.HasVerifiedSession, "Log out", "Website login")
        _account.Text = If(_login.HasVerifiedSession, $"Signed in as {_login.Username} · {_login.RoleSummary}", "Not signed in. Use Website login to unlock the controls.")
        ' A tier above 0 shows the expiry in local time. Otherwise a trial failure reason takes
        ' priority over the remaining time.
        _trialStatus.Text = If(tier > 0, $"Subscription tier {tier}, valid until {_license.Expiry.LocalDateTime:g}",
                               If(_trial.FailureReason <> "", _trial.FailureReason, $"Trial time left: {_trial.Remaining:hh\:mm\:ss}"))
        ' Palettes has four entries, so the tier must stay within 0 to 3. Invalidate(True) also
        ' repaints the child controls, so the panels pick up the new colours.
        If DashboardThemes.Tier <> tier Then
            DashboardThemes.Tier = tier
            Invalidate(True)
        End If
    End Sub

    ''' <summary>Shows the three locks; True when any changed since it was last shown.</summary>
    Private Function ReadLocks() As Boolean
        Dim changed = False
        For i = 0 To 2
            Dim isOn = KeyboardLocks.IsOn(Locks(i))
            ' Locks already matching their button are skipped. The buttons keep the last shown
            ' state, which Switched compares against.
            If isOn = _lineButtons(i).IsOn Then Continue For
            changed = True
            _lineButtons(i).IsOn = isOn
            _lineButtons(i).Invalidate()
        Next
        Return changed
    End Function

    Private Sub SwitchLine(sender As Object, e As EventArgs)
        Dim key = CType(CType(sender, Control).Tag, KeyboardLock)
        ' SetState's result is ignored here because Switched reads the real state back through
        ' ReadLocks.
        KeyboardLocks.SetState(key, Not KeyboardLocks.IsOn(key))
        Switched("")
    End Sub

    Private Sub RunCommand(command As String)
        Dim key As KeyboardLock, turnOn As Boolean
        ' The command is dropped when access is denied, when the code is unknown, or when the lock
        ' is already in the wanted state. For example, an ON code for Scroll while Scroll Lock is
        ' lit does nothing and reports nothing.
        If Not Allowed() OrElse Not _names.Codes.TryResolve(command, key, turnOn) OrElse KeyboardLocks.IsOn(key) = turnOn Then Return
        ' The time is taken before SetState, which sleeps 80 ms, so the report carries the moment
        ' the command was handled.
        Dim triggered = DateTime.UtcNow.ToString("o")
        ' Switched runs only when SetState sees the lock reach the wanted state.
        If KeyboardLocks.SetState(key, turnOn) Then Switched(triggered)
    End Sub

    ''' <summary>After a switch: the gate timer for a gate-named Scroll Lock line, then the report.</summary>
    Private Sub Switched(triggerObserved As String)
        ' This value is captured before ReadLocks overwrites the button's IsOn, because it is the
        ' only record of the earlier state.
        Dim scrollWasOn = _lineButtons(2).IsOn
        ReadLocks()
        ' The timer opens only when Scroll Lock really changed and its name passes IsGateName.
        ' Turning the lock on means "Opening".
        If _lineButtons(2).IsOn <> scrollWasOn AndAlso LineNameStore.IsGateName(_names.Scroll) Then
            Dim gate As New GateProgressForm(_names.Scroll, If(_lineButtons(2).IsOn, "Opening", "Closing"))
            ' The timer opens modeless with this form as owner, so the dashboard stays usable.
            gate.Show(Me)
        End If
        Report(triggerObserved)
    End Sub

    ''' <summary>Reports the states to the website (live report) and the line files.</summary>
    Private Async Sub Report(triggerObserved As String, Optional namesOnly As Boolean = False)
        ' The states come from the buttons, which ReadLocks refreshed just before Report was
        ' called.
        Dim caps = _lineButtons(0).IsOn, num = _lineButtons(1).IsOn, scroll = _lineButtons(2).IsOn
        Dim token = _reports.Token
        ' Allowed is passed as a delegate so that access can be checked again at publish time.
        Dim result = Await _login.PublishKeyboardAsync(Environment.MachineName, caps, num, scroll, DateTime.UtcNow.ToString("o"), triggerObserved, _names, AddressOf Allowed, token, namesOnly)
        ' A names-only report skips the status publish. Otherwise the status results are joined
        ' with " · " after the website result.
        If Not namesOnly Then result &= " " & String.Join(" · ", Await StatusReporter.PublishAsync(caps, num, scroll, AddressOf Allowed, token))
        ' This Async Sub can resume after the form has closed, so the label is updated only while
        ' the form is not disposed.
        If Not IsDisposed Then _reportStatus.Text = result
    End Sub

    Private Sub SaveNames(sender As Object, e As EventArgs)
        ' Kind is Nothing when no source is selected.
        Dim names As New LineNames With {
            .Caps = _lineNames(0).Text, .Num = _lineNames(1).Text, .Scroll = _lineNames(2).Text,
            .Codes = New TriggerCodes With {.CapsOn = _onCodes(0).Text, .CapsOff = _offCodes(0).Text, .NumOn = _onCodes(1).Text,
                                            .NumOff = _offCodes(1).Text, .ScrollOn = _onCodes(2).Text, .ScrollOff = _offCodes(2).Text},
            .Source = New TriggerSource With {.Kind = CStr(_sourceKind.SelectedItem), .Location = _sourceLocation.Text}}
        Try
            ' Save validates first and throws an ArgumentException for bad codes or names, in
            ' which case nothing is written.
            LineNameStore.Save(NamesPath, names)
        Catch ex As ArgumentException
            MessageBox.Show(Me, ex.Message, "HSSP Prime", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        _names = names
        ' Configure is applied either way, and Start follows only if polling was already running.
        ' A poller the user stopped therefore stays stopped.
        Dim wasPolling = _poller.IsRunning
        _poller.Configure(names.Source)
        If wasPolling Then _poller.Start()
        ' Only the names go to the website here, because the lock states did not change.
        Report("", namesOnly:=True)
    End Sub

    Private Sub ImportActivation(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog With {.Title = "Import activation", .Filter = "Activation files (*.json)|*.json|All files (*.*)|*.*"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                _license.ImportFile(dialog.FileName)
                MessageBox.Show(Me, "Activation installed.", "HSSP Prime", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                ' An import failure of any type is shown as a warning, and the activation is not
                ' confirmed.
                MessageBox.Show(Me, ex.Message, "HSSP Prime", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub
End Class
