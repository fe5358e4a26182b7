' Lets only one instance run per session by using a named mutex. It then runs the main window and
' turns any exception that escapes into a log entry and an error message box.
Imports System.Threading

Friend Module Program
    <STAThread>
    Sub Main()
        Dim createdNew As Boolean
        ' Session-local mutex: no cross-user admin requirement and no global namespace prefix.
        Using mutex = New Mutex(True, "Local\HSSPPrime.Subscription", createdNew)
            ' Another process already owns the mutex. The return sits before the Try, so the
            ' Finally never releases a mutex this process did not acquire.
            If Not createdNew Then
                MessageBox.Show("HSSP Prime is already running. Use its existing window.",
                                "HSSP Prime", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Try
                ' These settings must be applied before the first window is created, so the main
                ' form is built after them.
                Application.EnableVisualStyles()
                Application.SetCompatibleTextRenderingDefault(False)
                Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
                Using mainForm = New MainForm()
                    Application.Run(mainForm)
                End Using
            Catch ex As Exception
                AppDiagnostics.Write($"Application stopped: {ex.GetType().Name}: {ex.Message}")
                MessageBox.Show(
                    "HSSP Prime stopped after an unexpected error. Your saved login and usage record were kept. Please restart the app. Details are in the local diagnostics log.",
                    "HSSP Prime", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                mutex.ReleaseMutex()
            End Try
        End Using
    End Sub
End Module
