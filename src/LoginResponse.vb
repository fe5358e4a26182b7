' Interprets login responses from a publishing server, given either as JSON or as a Drupal 7 HTML
' page. ReadUsername gates the JSON checks: CanPublish and IsAdministrator first require a valid
' signed-in username. They then parse the body again and accept only a literal JSON true for their
' flag. Parse errors and missing properties end in False or an empty string, not an exception.
Imports System.Net
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>Recognizes a confirmed publisher login response.</summary>
Friend NotInheritable Class LoginResponse

    ''' <summary>Allows publishing only for an authenticated user with explicit rights.</summary>
    Public Shared Function CanPublish(body As String) As Boolean
        If ReadUsername(body).Length = 0 Then Return False
        Try
            Using document = JsonDocument.Parse(body)
                Dim value = document.RootElement.GetProperty("can_publish")
                ' A string "true" or the number 1 yields False here; only the JSON literal true
                ' counts.
                Return value.ValueKind = JsonValueKind.True
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Returns whether the server grants administrative rights.</summary>
    Public Shared Function IsAdministrator(body As String) As Boolean
        If ReadUsername(body).Length = 0 Then Return False
        Try
            Using document = JsonDocument.Parse(body)
                Dim value = document.RootElement.GetProperty("is_admin")
                Return value.ValueKind = JsonValueKind.True
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Reads and validates a signed-in username.</summary>
    Public Shared Function ReadUsername(body As String) As String
        ' A missing authenticated or username property, a non-string username or invalid JSON
        ' throws into the catch, giving an empty string.
        Try
            Dim value As String
            If body Is Nothing OrElse body.Length > 8192 Then Return ""
            Using document = JsonDocument.Parse(body)
                With document.RootElement
                    If .GetProperty("authenticated").ValueKind <> JsonValueKind.True Then Return ""
                    value = .GetProperty("username").GetString()
                End With
            End Using
            ' Length is checked before trimming, so "  alice " is returned as "alice", while a
            ' whitespace-only name gives an empty string.
            Return If(Not String.IsNullOrWhiteSpace(value) AndAlso value.Length <= 128 AndAlso
                       Not value.Any(Function(c) Char.IsControl(c)), value.Trim(), "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>Recognizes the Drupal 7 publisher page of a signed-in user, not a login form.</summary>
    Public Shared Function IsDrupal7Authenticated(status As HttpStatusCode, mediaType As String,
                                                   html As String) As Boolean
        ' The media type must equal text/html exactly, so a value still carrying a charset
        ' parameter is refused.
        If status <> HttpStatusCode.OK OrElse
           Not String.Equals(mediaType, "text/html", StringComparison.OrdinalIgnoreCase) OrElse
           String.IsNullOrEmpty(html) Then Return False
        ' Only the first body tag and the first quoted class attribute inside it are examined.
        Dim body = Regex.Match(html, "<body\b[^>]*>", RegexOptions.IgnoreCase, TimeSpan.FromSeconds(1))
        If Not body.Success Then Return False
        Dim classes = Regex.Match(body.Value, "\bclass\s*=\s*([""'])(.*?)\1", RegexOptions.IgnoreCase, TimeSpan.FromSeconds(1))
        If Not classes.Success Then Return False
        Dim classList = Regex.Split(classes.Groups(2).Value, "\s+")
        ' Classes are compared whole, so "page logged-in" passes, while a list holding both
        ' logged-in and not-logged-in fails.
        Return classList.Contains("logged-in") AndAlso Not classList.Contains("not-logged-in")
    End Function

    ''' <summary>
    ''' Accepts a 200 JSON or plain-text response whose trimmed body is exactly 1 or that yields a
    ''' username from ReadUsername.
    ''' </summary>
    Public Shared Function IsAuthenticated(status As HttpStatusCode,
                                            mediaType As String,
                                            body As String) As Boolean
        ' HTTP status alone is not trusted as a successful login result.
        Return status = HttpStatusCode.OK AndAlso
               (String.Equals(mediaType, "application/json", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(mediaType, "text/plain", StringComparison.OrdinalIgnoreCase)) AndAlso
               body IsNot Nothing AndAlso
               (body.Trim() = "1" OrElse ReadUsername(body).Length > 0)
    End Function

    ''' <summary>Reads one metadata field without exposing unrelated metadata.</summary>
    Public Shared Function ReadField(body As String, field As String) As String
        Try
            Using document = JsonDocument.Parse(body)
                ' A JSON null gives Nothing; a missing field, non-string value or unparseable body
                ' gives an empty string.
                Return document.RootElement.GetProperty(field).GetString()
            End Using
        Catch
            Return ""
        End Try
    End Function
End Class
