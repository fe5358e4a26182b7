Imports System.Threading
Imports Microsoft.Web.WebView2.WinForms

''' <summary>
''' Runs the program's windows, timers and async continuations on the test's thread, as its message
''' loop does, and signs in on the website stand-in as a person does in the login window.
''' </summary>
Friend Module Ui
    Public Const User As String = "operator"
    Public Const Password As String = "operator-pass"
    Public ReadOnly AppData As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "HSSPPrime")
    Public ReadOnly SiteData As String = Environment.GetEnvironmentVariable("HSSP_SITE_DATA")

    Public Sub UseMessageLoop()
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
    End Sub

    Public Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim clock = Stopwatch.StartNew()
        Do Until condition()
            If clock.Elapsed.TotalSeconds > seconds Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    Public Function Result(Of T)(task As Task(Of T)) As T
        Complete(task)
        Return task.Result
    End Function

    Public Sub Complete(task As Task)
        Assert.True(WaitFor(Function() task.IsCompleted), "The task did not finish.")
        task.GetAwaiter().GetResult()
    End Sub

    Public Function Browser(login As WebsiteLoginForm) As WebView2
        Return login.Controls.OfType(Of WebView2)().Single()
    End Function

    Public Function TempFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "hssp-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Shows the login window, opens the sign-in address with the user's name and password and
    ''' waits until the window has verified the login and closed itself.
    ''' </summary>
    Public Sub SignIn(login As WebsiteLoginForm)
        UseMessageLoop()
        login.Show()
        Assert.True(WaitFor(Function() Browser(login).CoreWebView2 IsNot Nothing))
        Browser(login).CoreWebView2.Navigate($"{WebsiteLoginForm.LoginUrl}&name={User}&pass={Password}")
        Assert.True(WaitFor(Function() login.HasVerifiedSession AndAlso Not login.Visible), "The login was not verified.")
    End Sub

    ''' <summary>Leaves a verified saved login, as a sign-in in an earlier run does.</summary>
    Public Sub SaveSignedInLogin()
        Using login As New WebsiteLoginForm()
            SignIn(login)
        End Using
    End Sub

    ''' <summary>Starts the main window with a saved login and waits until its line buttons unlock.</summary>
    Public Function OpenUnlockedMainForm() As MainForm
        SaveSignedInLogin()
        Dim form As New MainForm()
        form.Show()
        Assert.True(WaitFor(Function() form._lineButtons.All(Function(b) b.Enabled)), "The main window stayed locked.")
        Return form
    End Function
End Module
