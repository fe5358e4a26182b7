' Stand-in for the websites that HSSP Prime calls, https on 127.0.0.1:443 (see README.md):
' - lanverex.example: the sign-in page, the session status, the live report and the activation
'   licence server, which always refuses;
' - triggers.example: the trigger file, data/2r.txt;
' - lanverex.co.za: the line files, data/line1state.txt to line3state.txt.
' Arguments: the users file, the data folder, the certificate and its key (PEM files).
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http

Module Website
    Private Const SessionCookie As String = "HSSPSESS"
    Private Const SignInHelp As String = "To sign in, open https://lanverex.example/automation/?q=user&name=NAME&pass=PASSWORD with a user of stubs/Website/users.txt."
    ' Each user: name, password, can_publish, is_admin, role_summary.
    Private Users As String()()
    Private DataFolder As String
    ' Session id to {user name, report token}, kept in sessions.json so a restart keeps sign-ins.
    Private Sessions As Dictionary(Of String, String())
    Private ReadOnly Gate As New Object()

    Sub Main(args As String())
        Users = File.ReadAllLines(args(0)).Where(Function(line) line.Trim() <> "" AndAlso Not line.StartsWith("#")).
            Select(Function(line) line.Split(","c).Select(Function(field) field.Trim()).ToArray()).ToArray()
        DataFolder = args(1)
        Directory.CreateDirectory(DataFolder)
        Sessions = If(File.Exists(DataPath("sessions.json")),
                      JsonSerializer.Deserialize(Of Dictionary(Of String, String()))(File.ReadAllText(DataPath("sessions.json"))),
                      New Dictionary(Of String, String()))
        If Not File.Exists(DataPath("2r.txt")) Then File.WriteAllText(DataPath("2r.txt"), "idle")
        Dim certificate = X509Certificate2.CreateFromPemFile(args(2), args(3))
        Dim builder = WebApplication.CreateBuilder()
        builder.WebHost.ConfigureKestrel(Sub(options) options.Listen(IPAddress.Loopback, 443, Sub(listen) listen.UseHttps(certificate)))
        Dim app = builder.Build()
        RunExtensions.Run(app, AddressOf AnswerAsync)
        app.Run()
    End Sub

    Private Function DataPath(name As String) As String
        Return Path.Combine(DataFolder, name)
    End Function

    Private Function NewToken() As String
        Return Convert.ToHexString(RandomNumberGenerator.GetBytes(16)).ToLowerInvariant()
    End Function

    Private Sub SaveSessions()
        File.WriteAllText(DataPath("sessions.json"), JsonSerializer.Serialize(Sessions))
    End Sub

    Private Function Answer(context As HttpContext, status As Integer, contentType As String, body As String) As Task
        context.Response.StatusCode = status
        context.Response.ContentType = contentType
        Return context.Response.WriteAsync(body)
    End Function

    Private Function Json(context As HttpContext, status As Integer, value As Object) As Task
        Return Answer(context, status, "application/json", JsonSerializer.Serialize(value))
    End Function

    Private Async Function AnswerAsync(context As HttpContext) As Task
        Dim request = context.Request
        Dim session As String() = Nothing
        Dim user As String() = Nothing
        SyncLock Gate
            Dim id = request.Cookies(SessionCookie)
            If id IsNot Nothing AndAlso Sessions.TryGetValue(id, session) Then user = Users.FirstOrDefault(Function(u) u(0) = session(0))
        End SyncLock
        Dim isPost = HttpMethods.IsPost(request.Method)
        Select Case request.Host.Host & request.Path.Value
            Case "lanverex.example/automation/"
                Select Case CStr(request.Query("q"))
                    Case "user"
                        Await SignInAsync(context)
                    Case "user/logout"
                        SyncLock Gate
                            If request.Cookies(SessionCookie) IsNot Nothing AndAlso Sessions.Remove(request.Cookies(SessionCookie)) Then SaveSessions()
                        End SyncLock
                        context.Response.Cookies.Delete(SessionCookie)
                        Await Answer(context, 200, "text/plain", "Signed out." & vbCrLf & SignInHelp)
                    Case "node/1"
                        If isPost Then
                            Await ReportAsync(context, session, user)
                        ElseIf user Is Nothing Then
                            Await Answer(context, 200, "text/plain", "0")
                        Else
                            Await Json(context, 200, New Dictionary(Of String, Object) From {
                                {"authenticated", True}, {"username", user(0)}, {"can_publish", user(2) = "true"},
                                {"is_admin", user(3) = "true"}, {"report_token", session(1)}, {"role_summary", user(4)}})
                        End If
                    Case Else
                        Await Answer(context, 404, "text/plain", "Page not found.")
                End Select
            Case "lanverex.example/automation/hssp-activation.php"
                ' The licence server issues no activation: the offer needs a live session, the
                ' request is always refused.
                If isPost OrElse user Is Nothing Then
                    Await Answer(context, 403, "text/plain", "Activation refused.")
                Else
                    Await Json(context, 200, New Dictionary(Of String, String) From {{"token", NewToken()}})
                End If
            Case "triggers.example/automation/2r.txt"
                Await Answer(context, 200, "text/plain", File.ReadAllText(DataPath("2r.txt")))
            Case Else
                Dim lineFile = Regex.Match(request.Path.Value, "^/ufo/(line[123]state\.txt)$")
                If request.Host.Host <> "lanverex.co.za" OrElse Not lineFile.Success Then
                    Await Answer(context, 404, "text/plain", "Page not found.")
                ElseIf HttpMethods.IsPut(request.Method) Then
                    Using reader As New StreamReader(request.Body)
                        File.WriteAllText(DataPath(lineFile.Groups(1).Value), Await reader.ReadToEndAsync())
                    End Using
                    Await Answer(context, 200, "text/plain", "Stored.")
                ElseIf File.Exists(DataPath(lineFile.Groups(1).Value)) Then
                    Await Answer(context, 200, "text/plain", File.ReadAllText(DataPath(lineFile.Groups(1).Value)))
                Else
                    Await Answer(context, 404, "text/plain", "No state stored yet.")
                End If
        End Select
    End Function

    ''' <summary>The sign-in page: name and pass of a user start a session and set its cookie.</summary>
    Private Function SignInAsync(context As HttpContext) As Task
        Dim name = CStr(context.Request.Query("name")), password = CStr(context.Request.Query("pass"))
        If name = "" AndAlso password = "" Then Return Answer(context, 200, "text/plain", "Sign in to lanverex.example." & vbCrLf & SignInHelp)
        Dim user = Users.FirstOrDefault(Function(u) u(0) = name AndAlso u(1) = password)
        If user Is Nothing Then Return Answer(context, 200, "text/plain", "Sign-in failed: wrong or missing name or password." & vbCrLf & SignInHelp)
        Dim id = NewToken()
        SyncLock Gate
            Sessions(id) = {user(0), NewToken()}
            SaveSessions()
        End SyncLock
        context.Response.Cookies.Append(SessionCookie, id, New CookieOptions With {.Path = "/", .Secure = True, .HttpOnly = True})
        Return Answer(context, 200, "text/plain", $"Signed in as {user(0)}. HSSP Prime verifies the login within a few seconds.")
    End Function

    ''' <summary>The live report: accepted for a live session whose report token matches.</summary>
    Private Async Function ReportAsync(context As HttpContext, session As String(), user As String()) As Task
        Dim form = Await context.Request.ReadFormAsync()
        If user Is Nothing OrElse CStr(form("hssp_live_token")) <> session(1) Then
            Await Json(context, 200, New Dictionary(Of String, Boolean) From {{"ok", False}})
            Return
        End If
        Dim report As New Dictionary(Of String, String) From {{"user", user(0)}, {"received_utc", DateTime.UtcNow.ToString("o")}}
        For Each field In form.Where(Function(f) f.Key <> "hssp_live_token")
            report(field.Key) = field.Value
        Next
        SyncLock Gate
            File.AppendAllText(DataPath("live-reports.log"), JsonSerializer.Serialize(report) & Environment.NewLine)
        End SyncLock
        Await Json(context, 200, New Dictionary(Of String, Boolean) From {{"ok", True}})
    End Function
End Module
