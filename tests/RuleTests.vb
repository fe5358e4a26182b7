Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json

''' <summary>The rules, branches and error paths that the jobs rest on.</summary>
Public Class RuleTests
    Private Const Marker As String = "HSSP_LINE_NAMES_V1 "
    Private Shared ReadOnly Same As Func(Of Byte(), Byte()) = Function(data) data

    <Fact>
    Public Sub TriggerCodesRejectMalformedReservedAndDuplicateCodes()
        ' Forty characters is the longest code accepted; the 41-character code below fails, so the
        ' length limit includes 40.
        Call New TriggerCodes With {.CapsOn = New String("a"c, 40)}.Validate()
        ' Empty codes, codes with a space, over-long codes, codes with punctuation and Nothing
        ' must all throw ArgumentException rather than be accepted.
        For Each bad In {"", "two words", New String("a"c, 41), "semi;colon", Nothing}
            Assert.Throws(Of ArgumentException)(Sub() Call New TriggerCodes With {.CapsOn = bad}.Validate())
        Next
        ' Reserved words are matched without regard to case, since "LockPC" and "unlockpc" both
        ' fail; "iddle" is listed as a reserved word of its own.
        For Each reserved In {"IDLE", "iddle", "LockPC", "unlockpc"}
            Assert.Contains("reserved", Assert.Throws(Of ArgumentException)(Sub() Call New TriggerCodes With {.NumOn = reserved}.Validate()).Message)
        Next
        ' "LINE1ON" collides with one of the default codes, so the duplicate check refuses it and
        ' asks for a different code.
        Assert.Contains("different code", Assert.Throws(Of ArgumentException)(Sub() Call New TriggerCodes With {.ScrollOff = "LINE1ON"}.Validate()).Message)
    End Sub

    <Fact>
    Public Sub TryResolveMapsEachCodeToItsLineAndState()
        ' The default codes are used. Values() is expected to list them in the order caps on, caps
        ' off, num on, num off, scroll on, scroll off, matching the expected tuples by index.
        Dim codes As New TriggerCodes()
        Dim expected = {(KeyboardLock.CapsLock, True), (KeyboardLock.CapsLock, False), (KeyboardLock.NumLock, True),
                        (KeyboardLock.NumLock, False), (KeyboardLock.ScrollLock, True), (KeyboardLock.ScrollLock, False)}
        ' Both outputs are passed by reference and reused, so each successful TryResolve
        ' overwrites the pair.
        Dim key As KeyboardLock, turnOn As Boolean
        For i = 0 To 5
            Assert.True(codes.TryResolve(codes.Values()(i), key, turnOn))
            Assert.Equal(expected(i), (key, turnOn))
        Next
        ' Surrounding spaces and a trailing line feed are ignored, so a command read from a file
        ' line still resolves. With the defaults, "LINE2OFF" means Num Lock off.
        Assert.True(codes.TryResolve(" LINE2OFF " & vbLf, key, turnOn))
        Assert.Equal((KeyboardLock.NumLock, False), (key, turnOn))
        ' A reserved word or Nothing makes TryResolve return False instead of throwing.
        Assert.False(codes.TryResolve("idle", key, turnOn))
        Assert.False(codes.TryResolve(Nothing, key, turnOn))
    End Sub

    <Fact>
    Public Sub LineNamesLoadKeepsTheLastValidRecordAndSkipsBadOnes()
        ' Each test works in a fresh GUID-named temp folder, so files left by other tests cannot
        ' leak in.
        Dim file = Path.Combine(TempFolder(), "line-names.txt")
        ' Neither a marker-free line nor a malformed record may make the load fail. With no valid
        ' record the defaults come back, and Caps is "CAPS LOCK".
        IO.File.WriteAllLines(file, {"Marker-free notes are ignored.", Marker & "{broken"})
        Assert.Equal("CAPS LOCK", LineNameStore.Load(file).Caps)
        ' A gate name on Caps Lock breaks only the save rule, so it still loads.
        IO.File.AppendAllLines(file, {Marker & JsonSerializer.Serialize(New LineNames With {.Caps = "First"}),
                                      Marker & JsonSerializer.Serialize(New LineNames With {.Caps = "Main Gate"}),
                                      Marker & JsonSerializer.Serialize(New LineNames With {.Caps = "Bad codes", .Codes = New TriggerCodes With {.NumOn = "idle"}}),
                                      Marker & JsonSerializer.Serialize(New LineNames With {.Caps = New String("x"c, 41)}),
                                      Marker & JsonSerializer.Serialize(New LineNames With {.Caps = "Bad source", .Source = New TriggerSource With {.Kind = "Ftp"}}),
                                      Marker & "{broken"})
        ' Records are read in order, and the last one that parses and validates wins. "Main Gate"
        ' replaces "First", and each later record is skipped: a reserved trigger code, a
        ' 41-character name, an unknown source kind and broken JSON.
        Assert.Equal("Main Gate", LineNameStore.Load(file).Caps)
    End Sub

    <Fact>
    Public Sub LineNamesSaveEnforcesTheGateRuleAndKeepsTheFilesEncoding()
        Dim file = Path.Combine(TempFolder(), "line-names.txt")
        ' The file is written as UTF-16 little-endian with a byte order mark, and the non-ASCII
        ' text makes the encoding matter.
        IO.File.WriteAllText(file, "Namen für die Leitungen", Encoding.Unicode)
        Dim before = IO.File.ReadAllBytes(file)
        Assert.Contains("Line 3 · Scroll Lock", Assert.Throws(Of ArgumentException)(Sub() LineNameStore.Save(file, New LineNames With {.Num = "Gates"})).Message)
        ' A refused save must leave the file byte for byte unchanged, so validation has to finish
        ' before anything is written.
        Assert.Equal(before, IO.File.ReadAllBytes(file))
        LineNameStore.Save(file, New LineNames With {.Caps = "Pumpe", .Scroll = "Main Gate"})
        ' The file still begins with FF FE, the UTF-16 LE byte order mark, so Save keeps the
        ' encoding the file already had.
        Assert.Equal(New Byte() {&HFF, &HFE}, IO.File.ReadAllBytes(file).Take(2))
        ' The saved name must come back through Load, so Save writes a record that Load accepts.
        Assert.Equal("Pumpe", LineNameStore.Load(file).Caps)
    End Sub

    <Fact>
    Public Sub IsGateNameMatchesGateWordsAndGatePrefixes()
        ' The whole word gate or gates counts in any case. So does a name that starts with
        ' gatecontrol, gateopen or gateclose, with or without trailing digits.
        For Each gate In {"Main Gate", "GATES", "gatecontrol1", "GateOpen2", "gateclose"}
            Assert.True(LineNameStore.IsGateName(gate), gate)
        Next
        ' Containing the letters is not enough: "Gateway" and "Tailgate" fail, and "gateopen"
        ' counts only at the start of the name. A blank name and Nothing return False.
        For Each other In {"Gateway", "Tailgate", "My gateopen", " ", Nothing}
            Assert.False(LineNameStore.IsGateName(other), other)
        Next
    End Sub

    <Fact>
    Public Sub TrialRejectsBadRecordsAndASecondInstance()
        ' Four records that must be refused: Version 2, negative seconds, 18001 seconds, and a
        ' 65537-digit number.
        For Each record In {"{""Version"":2,""ReservedSeconds"":0}", "{""Version"":1,""ReservedSeconds"":-1}",
                            "{""Version"":1,""ReservedSeconds"":18001}", "{""Version"":1,""ReservedSeconds"":" & New String("1"c, 65537) & "}"}
            Dim folder = TempFolder()
            IO.File.WriteAllText(Path.Combine(folder, "trial.dat"), record)
            Using trial As New TrialSession(folder, Function() 0, Same, Same)
                ' A refused record leaves the session failed rather than starting a fresh trial.
                ' The reason begins "Usage record unavailable", EnsureAllowed returns False and no
                ' time remains.
                Assert.StartsWith("Usage record unavailable", trial.FailureReason)
                Assert.False(trial.EnsureAllowed())
                Assert.Equal(TimeSpan.Zero, trial.Remaining)
            End Using
        Next
        Dim sharedFolder = TempFolder()
        ' Both sessions share one folder. While the first is active, the second's Start returns
        ' False and gives a non-empty reason.
        Using first As New TrialSession(sharedFolder, Function() 0, Same, Same), second As New TrialSession(sharedFolder, Function() 0, Same, Same)
            Assert.True(first.EnsureAllowed())
            Assert.False(second.Start())
            Assert.NotEqual("", second.FailureReason)
        End Using
    End Sub

    <Fact>
    Public Sub TrialRecordIsProtectedForTheUserAndFailsWhenCorrupt()
        Dim folder = TempFolder()
        Using trial As New TrialSession(folder)
            ' With the default arguments, the session uses the built-in byte transforms and writes
            ' trial.dat.
            Assert.True(trial.EnsureAllowed())
        End Using
        Dim file = Path.Combine(folder, "trial.dat")
        ' The field name does not appear in the stored file, so the record is not kept as readable
        ' JSON.
        Assert.DoesNotContain("ReservedSeconds", IO.File.ReadAllText(file))
        Using trial As New TrialSession(folder, startImmediately:=False)
            Assert.Equal("", trial.FailureReason)
            ' Reopening without starting reports LimitSeconds minus 15, so the single started
            ' session was charged 15 seconds in total.
            Assert.Equal(TrialSession.LimitSeconds - 15, trial.Remaining.TotalSeconds)
        End Using
        Dim bytes = IO.File.ReadAllBytes(file)
        ' Flipping the low bit of the last byte must make the record unreadable, so a change to
        ' the stored bytes is caught instead of producing a different usage figure.
        bytes(bytes.Length - 1) = bytes(bytes.Length - 1) Xor CByte(1)
        IO.File.WriteAllBytes(file, bytes)
        Using trial As New TrialSession(folder)
            Assert.StartsWith("Usage record unavailable", trial.FailureReason)
            Assert.False(trial.EnsureAllowed())
        End Using
    End Sub

    <Fact>
    Public Sub LoginResponseAcceptsOnlyAnAuthenticatedAnswer()
        ' A username padded with spaces and a null role_summary do not stop the answer counting as
        ' authenticated.
        Dim body = "{""authenticated"":true,""username"":"" alice "",""can_publish"":true,""is_admin"":true,""role_summary"":null}"
        Assert.True(LoginResponse.IsAuthenticated(HttpStatusCode.OK, "application/json", body))
        ' The content type is compared without regard to case, and a plain-text body of 1 with
        ' whitespace around it also counts.
        Assert.True(LoginResponse.IsAuthenticated(HttpStatusCode.OK, "TEXT/PLAIN", " 1 "))
        ' The same body fails with an HTML content type or a redirect status, so status 200 and a
        ' JSON or plain-text type are both required.
        Assert.False(LoginResponse.IsAuthenticated(HttpStatusCode.OK, "text/html", body))
        Assert.False(LoginResponse.IsAuthenticated(HttpStatusCode.Found, "application/json", body))
        Assert.False(LoginResponse.IsAuthenticated(HttpStatusCode.OK, "text/plain", "0"))
        Assert.False(LoginResponse.IsAuthenticated(HttpStatusCode.OK, "application/json", Nothing))
    End Sub

    <Fact>
    Public Sub LoginResponseReadsUsernameRightsAndFieldsWithinTheirLimits()
        ' Builds the answer from raw JSON fragments, so each case can change the JSON type of a
        ' single token.
        Dim answer = Function(authenticated As String, username As String, extra As String) $"{{""authenticated"":{authenticated},""username"":{username}{extra}}}"
        Assert.Equal("alice", LoginResponse.ReadUsername(answer("true", """ alice """, "")))
        ' 128 characters is the longest username accepted; 129 is refused below.
        Assert.Equal(New String("a"c, 128), LoginResponse.ReadUsername(answer("true", """" & New String("a"c, 128) & """", "")))
        ' Each of these returns "" rather than throwing: a username that is too long, a control
        ' character, authenticated given as a string, a numeric username, a username of only
        ' spaces, a body made too large by 8192 spaces of padding, broken JSON, and Nothing.
        For Each refused In {answer("true", """" & New String("a"c, 129) & """", ""), answer("true", """a\u0007b""", ""),
                             answer("""true""", """alice""", ""), answer("true", "7", ""), answer("true", """   """, ""),
                             answer("true", """alice""", ",""pad"":""" & New String(" "c, 8192) & """"), "{broken", Nothing}
            Assert.Equal("", LoginResponse.ReadUsername(refused))
        Next
        Assert.True(LoginResponse.CanPublish(answer("true", """alice""", ",""can_publish"":true")))
        Assert.True(LoginResponse.IsAdministrator(answer("true", """alice""", ",""is_admin"":true")))
        ' Rights count only as JSON true: the string "true", the number 1 and a missing field all
        ' give False.
        For Each extra In {",""can_publish"":""true"",""is_admin"":""true""", ",""can_publish"":1,""is_admin"":1", ""}
            Assert.False(LoginResponse.CanPublish(answer("true", """alice""", extra)))
            Assert.False(LoginResponse.IsAdministrator(answer("true", """alice""", extra)))
        Next
        ' Rights are withheld when the answer is not authenticated or the username is empty, even
        ' when the flag is true.
        Assert.False(LoginResponse.CanPublish(answer("false", """alice""", ",""can_publish"":true")))
        Assert.False(LoginResponse.IsAdministrator(answer("true", """""", ",""is_admin"":true")))
        ' ReadField returns "" for a field that is missing or not a string, but Nothing for an
        ' explicit null, so callers can tell the two apart.
        Assert.Equal("Publisher", LoginResponse.ReadField("{""role_summary"":""Publisher""}", "role_summary"))
        Assert.Equal("", LoginResponse.ReadField("{""other"":1}", "role_summary"))
        Assert.Equal("", LoginResponse.ReadField("{""role_summary"":5}", "role_summary"))
        Assert.Null(LoginResponse.ReadField("{""role_summary"":null}", "role_summary"))
    End Sub

    <Fact>
    Public Sub Drupal7PageCountsOnlyALoggedInBodyClass()
        ' Case in the tag does not matter, other attributes may come before class, single quotes
        ' are accepted, and logged-in must be a whole class token.
        Assert.True(LoginResponse.IsDrupal7Authenticated(HttpStatusCode.OK, "text/html", "<html><BODY id=x class='html logged-in page'>"))
        ' not-logged-in must not match as a substring, a body with both classes is refused, and
        ' the class counts only on the body element.
        For Each html In {"<body class=""not-logged-in"">", "<body class=""logged-in not-logged-in"">", "<body>", "<div class=""logged-in"">", ""}
            Assert.False(LoginResponse.IsDrupal7Authenticated(HttpStatusCode.OK, "text/html", html))
        Next
        ' A plain-text content type or a redirect status fails even with the right HTML.
        Assert.False(LoginResponse.IsDrupal7Authenticated(HttpStatusCode.OK, "text/plain", "<body class=""logged-in"">"))
        Assert.False(LoginResponse.IsDrupal7Authenticated(HttpStatusCode.Found, "text/html", "<body class=""logged-in"">"))
    End Sub

    <Fact>
    Public Sub CorruptSavedLoginIsNeverTrusted()
        Dim file = Path.Combine(TempFolder(), "login-session.json")
        IO.File.WriteAllText(file, "{broken")
        ' An unparseable saved-login file loads as logged out instead of throwing.
        Assert.True(New LoginSessionStore(file).Load().LoggedOut)
        ' Cookies that do not decode for this user: the login window drops them and records a logout.
        Dim store As New LoginSessionStore()
        Directory.CreateDirectory(AppData)
        IO.File.WriteAllText(Path.Combine(AppData, "login-session.json"),
                             JsonSerializer.Serialize(New SavedLoginState With {.LoggedOut = False, .ProtectedCookies = Convert.ToBase64String({1, 2, 3})}))
        ' Three arbitrary bytes do not decode as protected cookies, so reading them throws a
        ' Win32Exception.
        Assert.ThrowsAny(Of ComponentModel.Win32Exception)(Sub() store.ReadCookies(store.Load()))
        ' The window's async setup continues on this thread's WinForms context, and Complete pumps
        ' messages until the task ends.
        UseMessageLoop()
        Using login As New WebsiteLoginForm()
            Complete(login.InitializeAsync())
            ' After setup meets the undecodable cookies, the window reports no saved session, and
            ' the store's next Load is LoggedOut.
            Assert.False(login.HasSavedSession)
        End Using
        Assert.True(store.Load().LoggedOut)
    End Sub

    <Fact>
    Public Sub SubscriptionRefusesMissingOversizedAndMalformedFiles()
        Dim folder = TempFolder()
        Dim license As New SubscriptionLicense(folder)
        Dim file = Path.Combine(folder, "activation.json")
        ' Import checks in turn: a missing file, over 8192 characters, a JSON null, a payload that
        ' is not Base64, and broken JSON each give their own exception.
        Assert.Throws(Of FileNotFoundException)(Sub() license.ImportFile(file))
        IO.File.WriteAllText(file, New String(" "c, 8193))
        Assert.Equal("Activation file is too large.", Assert.Throws(Of InvalidDataException)(Sub() license.ImportFile(file)).Message)
        IO.File.WriteAllText(file, "null")
        Assert.Equal("Invalid activation file.", Assert.Throws(Of InvalidDataException)(Sub() license.ImportFile(file)).Message)
        IO.File.WriteAllText(file, "{""Payload"":""not base64!"",""Signature"":""""}")
        Assert.Throws(Of FormatException)(Sub() license.ImportFile(file))
        IO.File.WriteAllText(file, "{broken")
        Assert.ThrowsAny(Of JsonException)(Sub() license.ImportFile(file))
        ' None of the failed imports installs anything.
        Assert.False(license.HasInstalledActivation)
        ' An installed file that does not validate leaves the next start without a grant.
        IO.File.Copy(file, Path.Combine(folder, "subscription.json"))
        Dim reloaded As New SubscriptionLicense(folder)
        ' The file's presence alone makes HasInstalledActivation true. It does not validate,
        ' though, so IsValid is False and Expiry stays at DateTimeOffset.MinValue.
        Assert.True(reloaded.HasInstalledActivation)
        Assert.False(reloaded.IsValid)
        Assert.Equal(DateTimeOffset.MinValue, reloaded.Expiry)
    End Sub

    <Fact>
    Public Sub TriggerSourceValidateAcceptsKnownKindsAndHttpsAddresses()
        ' A default source and a Local source with a path both pass when the argument is False.
        For Each good In {New TriggerSource(), New TriggerSource With {.Kind = "Local", .Location = "/tmp/2r.txt"}}
            good.Validate(False)
        Next
        ' With the argument True this http address passes; the same address fails below with
        ' False.
        Call New TriggerSource With {.Location = "http://triggers.example/2r.txt"}.Validate(True)
        ' An unknown kind, a blank local path, http with False, a relative path and an ftp scheme
        ' all throw ArgumentException.
        For Each bad In {New TriggerSource With {.Kind = "Ftp"}, New TriggerSource With {.Kind = "Local", .Location = " "},
                         New TriggerSource With {.Location = "http://triggers.example/2r.txt"}, New TriggerSource With {.Location = "2r.txt"},
                         New TriggerSource With {.Location = "ftp://triggers.example/2r.txt"}}
            Assert.Throws(Of ArgumentException)(Sub() bad.Validate(False))
        Next
    End Sub

    <Fact>
    Public Sub WebTriggerSourceReadsTheTrimmedFileAndThrowsOnAFailedAnswer()
        UseMessageLoop()
        Using client As New HttpClient()
            ' The default source reads 2r.txt from the site data folder named by HSSP_SITE_DATA
            ' and returns it trimmed.
            Assert.Equal(IO.File.ReadAllText(Path.Combine(SiteData, "2r.txt")).Trim(), Result(New TriggerSource().ReadCommandAsync(client, Nothing)))
            Dim missing As New TriggerSource With {.Location = "https://triggers.example/automation/missing.txt"}
            ' A failing HTTP answer surfaces as HttpRequestException rather than empty text,
            ' because Result rethrows the task's exception.
            Assert.Throws(Of HttpRequestException)(Sub() Result(missing.ReadCommandAsync(client, Nothing)))
        End Using
    End Sub
End Class
