' Groups three sets of helpers. KeyboardLocks reads and toggles the Caps, Num and Scroll lock
' state through user32, passing each KeyboardLock value directly as a virtual-key code.
' LineNameStore keeps LineNames records as marker-prefixed JSON lines in an existing file: Save
' validates and appends a new line, and Load takes the last line that parses and validates.
' LoginResponse decides from an HTTP status, media type and body whether a login succeeded, either
' from a bare "1" body or from Drupal 7 body classes.
Imports System.Runtime.InteropServices
Imports System.Threading

Friend NotInheritable Class KeyboardLocks
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetKeyState(virtualKey As Integer) As Short
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Sub keybd_event(virtualKey As Byte, scanCode As Byte, flags As UInteger,
                                   extraInfo As UIntPtr)
    End Sub

    ''' <summary>
    ''' These are the standard keybd_event flags for an extended key and for key release.
    ''' </summary>
    Private Const KeyEventExtended As UInteger = 1
    Private Const KeyEventKeyUp As UInteger = 2

    Public Shared Function IsOn(key As KeyboardLock) As Boolean
        ' The low-order bit of GetKeyState is the key's toggle state, not whether it is held down.
        Return (GetKeyState(key) And 1) <> 0
    End Function

    Public Shared Function SetState(key As KeyboardLock, enabled As Boolean) As Boolean
        ' When the key is already in the requested state nothing is sent, so repeated calls cannot
        ' toggle it back.
        If IsOn(key) = enabled Then Return True
        ' Caps Lock is sent without the extended-key flag, and every other key with it.
        Dim flags = If(key = KeyboardLock.CapsLock, 0UI, KeyEventExtended)
        keybd_event(key, 0, flags, UIntPtr.Zero)
        keybd_event(key, 0, flags Or KeyEventKeyUp, UIntPtr.Zero)
        ' The pause gives the system time to process the synthetic press before the state is read
        ' again. False means the toggle did not take effect.
        Thread.Sleep(80)
        Return IsOn(key) = enabled
    End Function
End Class

Friend NotInheritable Class LineNameStore
    ''' <summary>
    ''' The trailing space is part of the marker, so the JSON starts right after it.
    ''' </summary>
    Private Const Marker As String = "HSSP_LINE_NAMES_V1 "

    Public Shared Function Load(filePath As String) As LineNames
        Dim names As New LineNames()
        ' Later valid lines replace earlier ones, so the last valid record wins. Malformed or
        ' invalid lines are skipped, and defaults are returned if none qualify. A missing file is
        ' not caught here.
        For Each rawLine In IO.File.ReadLines(filePath)
            If Not rawLine.StartsWith(Marker, StringComparison.Ordinal) Then Continue For
            Try
                ' A JSON "null" payload yields Nothing, which Validate rejects, so that line is
                ' skipped.
                Dim deserialized = System.Text.Json.JsonSerializer.Deserialize(Of LineNames)(
                    rawLine.Substring(Marker.Length))
                Validate(deserialized)
                names = deserialized
            Catch ex As Text.Json.JsonException
            Catch ex As ArgumentException
            End Try
        Next
        Return names
    End Function

    Public Shared Sub Validate(names As LineNames)
        If names Is Nothing Then Throw New ArgumentException("Enter all three line names.")
        If names.Codes Is Nothing Then Throw New ArgumentException("Enter trigger codes for all six actions.")
        ' The trigger codes are checked before the names. In Load, only ArgumentException or
        ' JsonException from these checks causes a line to be skipped.
        names.Codes.Validate()
        For Each value In {names.Caps, names.Num, names.Scroll}
            ' For example, "CAPS" passes, while a whitespace-only name, a 41-character name or one
            ' containing a tab or line break fails.
            If Not String.IsNullOrWhiteSpace(value) AndAlso
               value.Length <= 40 AndAlso Not value.Any(Function(c) Char.IsControl(c)) Then
                Continue For
            End If
            Throw New ArgumentException("Each line name must contain 1–40 characters, without line breaks.")
        Next
    End Sub

    Public Shared Sub Save(filePath As String, names As LineNames)
        Validate(names)
        ' FileMode.Open requires the file to exist already. FileShare.None keeps other handles out
        ' while the record is appended.
        Using stream As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            Dim encoding As Text.Encoding
            ' The reader is left open so disposing it keeps the stream usable. Peek forces BOM
            ' detection, so the appended text uses the file's existing encoding, or UTF-8 when
            ' there is no BOM.
            Using reader As New IO.StreamReader(stream, Text.Encoding.UTF8, True, 1024, True)
                reader.Peek()
                encoding = reader.CurrentEncoding
            End Using
            ' Reading moved the position, so seeking to the end is needed before appending.
            stream.Seek(0, IO.SeekOrigin.End)
            Using writer As New IO.StreamWriter(stream, encoding, 1024, True)
                ' The leading line break makes the marker start a line even if the file lacked a
                ' final newline. Load ignores the resulting blank lines.
                writer.WriteLine()
                writer.WriteLine(Marker & System.Text.Json.JsonSerializer.Serialize(names))
                writer.Flush()
                ' Flush(True) also asks the OS to write its buffers to disk before the file is
                ' released.
                stream.Flush(True)
            End Using
        End Using
    End Sub

End Class

Friend NotInheritable Class LineNames
    Public Property Codes As New TriggerCodes()
    Public Property Caps As String = "CAPS LOCK"
    Public Property Num As String = "NUM LOCK"
    Public Property Scroll As String = "SCROLL LOCK"
End Class

Friend NotInheritable Class LoginResponse
    Public Shared Function IsAuthenticated(status As System.Net.HttpStatusCode,
                                           mediaType As String,
                                           body As String) As Boolean
        ' The media type must equal one of the two values exactly, so a value that still carries a
        ' parameter such as charset fails. The body is trimmed first, so " 1\n" passes but "true"
        ' does not.
        Return status = System.Net.HttpStatusCode.OK AndAlso
               (String.Equals(mediaType, "application/json",
                              StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(mediaType, "text/plain",
                              StringComparison.OrdinalIgnoreCase)) AndAlso
               body IsNot Nothing AndAlso body.Trim() = "1"
    End Function

    Public Shared Function IsDrupal7Authenticated(status As System.Net.HttpStatusCode,
                                                  mediaType As String,
                                                  html As String) As Boolean
        If status <> System.Net.HttpStatusCode.OK OrElse
           Not String.Equals(mediaType, "text/html",
                             StringComparison.OrdinalIgnoreCase) OrElse
           String.IsNullOrEmpty(html) Then Return False

        ' Each match has a one-second timeout, and a timeout exception is not caught here.
        Dim bodyTag = Text.RegularExpressions.Regex.Match(
            html,
            "<body\b[^>]*>",
            Text.RegularExpressions.RegexOptions.IgnoreCase,
            TimeSpan.FromSeconds(1))
        If Not bodyTag.Success Then Return False
        ' Only the first body tag is examined. The captured opening quote must be matched by the
        ' same quote, so unquoted class values fail.
        Dim classAttribute = Text.RegularExpressions.Regex.Match(
            bodyTag.Value,
            "\bclass\s*=\s*([""'])(.*?)\1",
            Text.RegularExpressions.RegexOptions.IgnoreCase,
            TimeSpan.FromSeconds(1))
        If Not classAttribute.Success Then Return False
        Dim classes = Text.RegularExpressions.Regex.Split(classAttribute.Groups(2).Value, "\s+")

        ' Class tokens are compared exactly and case-sensitively. For example, "html logged-in
        ' page" yields True, while a body that also has "not-logged-in" yields False.
        Return classes.Contains("logged-in") AndAlso Not classes.Contains("not-logged-in")
    End Function

End Class
