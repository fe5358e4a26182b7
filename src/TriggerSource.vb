Imports System.IO
Imports System.Net.Http
Imports System.Threading

''' <summary>Where TriggerPoller reads its command: a file on this PC or an HTTPS address.</summary>
Friend NotInheritable Class TriggerSource
    ''' <summary>"Local" (a file on this PC) or "Web" (an HTTPS address).</summary>
    Public Property Kind As String = "Web"
    Public Property Location As String = TriggerPoller.DefaultUrl

    ''' <summary>
    ''' allowHttp also lets a plain http address pass for a Web source.
    ''' </summary>
    Public Sub Validate(allowHttp As Boolean)
        If Kind <> "Local" AndAlso Kind <> "Web" Then Throw New ArgumentException("Choose Local or Web as the trigger source.")
        If String.IsNullOrWhiteSpace(Location) Then Throw New ArgumentException("Enter the trigger file's path or web address.")
        Dim address As Uri = Nothing
        If Kind = "Web" AndAlso (Not Uri.TryCreate(Location, UriKind.Absolute, address) OrElse
                                 Not (address.Scheme = Uri.UriSchemeHttps OrElse (allowHttp AndAlso address.Scheme = Uri.UriSchemeHttp))) Then
            Throw New ArgumentException("Enter the web trigger file as a full https:// address.")
        End If
    End Sub

    ''' <summary>
    ''' Returns the trimmed command, or "" when there is none. A non-success status throws.
    ''' </summary>
    Public Async Function ReadCommandAsync(client As HttpClient, cancellation As CancellationToken) As Task(Of String)
        If Kind = "Local" Then Return File.ReadAllText(Location).Trim()
        Using response = Await client.GetAsync(Location, cancellation)
            response.EnsureSuccessStatusCode()
            Return (Await response.Content.ReadAsStringAsync()).Trim()
        End Using
    End Function
End Class
