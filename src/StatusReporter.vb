Imports System.Net.Http
Imports System.Text

''' <summary>
''' Uploads the plain-text line state files line1state.txt, line2state.txt and
''' line3state.txt, each just "ON" or "OFF", to the status webroot with HTTP PUT.
''' Redirects are never followed. Upload failures are reported per file instead
''' of being thrown.
''' </summary>
Friend NotInheritable Class StatusReporter
    ''' <summary>
    ''' One shared client for every upload. Redirects are not followed and each request times out
    ''' after 10 seconds.
    ''' </summary>
    Private Shared ReadOnly Client As HttpClient

    Private Const StatusBaseUrl As String = "https://lanverex.co.za/ufo/"

    Shared Sub New()
        Client = New HttpClient(New HttpClientHandler() With {.AllowAutoRedirect = False}) With {.Timeout = TimeSpan.FromSeconds(10)}
    End Sub

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Push the three line files to the status webroot. Returns one status string
    ''' per file that was attempted.
    ''' </summary>
    Public Shared Async Function PublishAsync(capsLockOn As Boolean, numLockOn As Boolean, scrollLockOn As Boolean,
                                              Optional allowed As Func(Of Boolean) = Nothing,
                                              Optional cancellation As Threading.CancellationToken = Nothing) As Task(Of IReadOnlyList(Of String))
        ' Fixed mapping: line1 is caps lock, line2 is num lock, line3 is scroll lock.
        Dim files = New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("line1state.txt", If(capsLockOn, "ON", "OFF")),
            New KeyValuePair(Of String, String)("line2state.txt", If(numLockOn, "ON", "OFF")),
            New KeyValuePair(Of String, String)("line3state.txt", If(scrollLockOn, "ON", "OFF"))}
        Dim results As New List(Of String)
        ' Files are sent one at a time, and a failed upload does not stop the later ones.
        For Each file In files
            ' Stop when cancelled or when the caller no longer allows publishing.
            If cancellation.IsCancellationRequested OrElse (allowed IsNot Nothing AndAlso Not allowed()) Then Exit For
            Dim url = StatusBaseUrl & file.Key
            ' New content for every request - StringContent is single-use.
            Using content = New StringContent(file.Value, Encoding.UTF8, "text/plain")
                Try
                    Using response = Await Client.PutAsync(url, content, cancellation)
                        ' A non-success status is recorded as a result line, not thrown.
                        results.Add(If(response.IsSuccessStatusCode,
                                       $"{file.Key} = {file.Value} (sent)",
                                       $"{file.Key} upload rejected by server (HTTP {CInt(response.StatusCode)})"))
                    End Using
                Catch ex As OperationCanceledException
                    ' Cancellation, including an HttpClient timeout, ends the loop, and the
                    ' remaining files get no result line.
                    Exit For
                Catch ex As Exception
                    results.Add($"{file.Key} upload failed: {ex.Message}")
                End Try
            End Using
        Next
        ' Holds fewer than three entries, or none, when stopped early.
        Return results
    End Function
End Class
