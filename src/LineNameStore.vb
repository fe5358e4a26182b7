' Saves and restores the three lock-line names, trigger source and trigger codes as a
' marker-prefixed JSON line appended to an existing file. Save validates strictly and appends a
' new line each time. Load scans every line and keeps the last one that parses and passes lenient
' validation, so later saves override earlier ones without the file being rewritten.
Imports System.Text.Json
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Friend NotInheritable Class LineNames
    Public Property Source As New TriggerSource()
    Public Property Codes As New TriggerCodes()
    Public Property Caps As String = "CAPS LOCK"
    Public Property Num As String = "NUM LOCK"
    Public Property Scroll As String = "SCROLL LOCK"
End Class

''' <summary>Persists line names at the end of the file.</summary>
Friend NotInheritable Class LineNameStore

    Private Const Marker As String = "HSSP_LINE_NAMES_V1 "

    Public Shared Function Load(filePath As String) As LineNames
        Dim names = New LineNames()
        ' Returns defaults when no marker line exists; malformed or invalid marker lines are
        ' skipped instead of failing the load.
        For Each line In File.ReadLines(filePath)
            If Not line.StartsWith(Marker, StringComparison.Ordinal) Then Continue For
            Try
                Dim loaded = JsonSerializer.Deserialize(Of LineNames)(line.Substring(Marker.Length))
                ' The gate rule is not enforced here, so a saved line naming Caps or Num after a
                ' gate still loads.
                Validate(loaded, enforceGate:=False)
                names = loaded
            Catch ex As JsonException
            Catch ex As ArgumentException
            End Try
        Next
        Return names
    End Function

    Public Shared Sub Validate(names As LineNames, Optional enforceGate As Boolean = True)
        If names Is Nothing Then Throw New ArgumentException("Enter all three line names.")
        If names.Codes Is Nothing Then Throw New ArgumentException("Enter trigger codes for all six actions.")
        names.Codes.Validate()
        If enforceGate AndAlso (IsGateName(names.Caps) OrElse IsGateName(names.Num)) Then
            Throw New ArgumentException("Gate functions must use Line 3 · Scroll Lock. Rename the Caps/Num line and assign the gate to Scroll Lock.")
        End If
        If names.Source Is Nothing Then Throw New ArgumentException("Choose a trigger source.")
        names.Source.Validate(False)
        For Each value In {names.Caps, names.Num, names.Scroll}
            ' A name passes with a non-blank character, at most 40 characters and no control
            ' characters, so tabs and line breaks fail.
            If Not String.IsNullOrWhiteSpace(value) AndAlso value.Length <= 40 AndAlso Not value.Any(Function(c) Char.IsControl(c)) Then Continue For
            Throw New ArgumentException("Each line name must contain 1–40 characters, without line breaks.")
        Next
    End Sub

    Public Shared Function IsGateName(value As String) As Boolean
        ' Case-insensitive: "Main Gate" and "gates" match as whole words and "GateOpen relay"
        ' matches the prefix branch, but "Gateway" does not.
        Return Not String.IsNullOrWhiteSpace(value) AndAlso Regex.IsMatch(value, "(?i)\bgates?\b|^gate(?:control|trigger|open|close)")
    End Function

    Public Shared Sub Save(filePath As String, names As LineNames)
        Validate(names, enforceGate:=True)
        Using stream As New FileStream(filePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Dim fileEncoding As Encoding
            Using reader As New StreamReader(stream, Encoding.UTF8, True, 1024, True)
                ' Peek makes the reader detect a byte-order mark, so the appended text uses the
                ' file's existing encoding, UTF-8 when none is found.
                reader.Peek()
                fileEncoding = reader.CurrentEncoding
            End Using
            stream.Seek(0, SeekOrigin.End)
            Using writer As New StreamWriter(stream, fileEncoding, 1024, True)
                ' The leading line break starts the marker on its own line even if the file lacks
                ' a trailing newline.
                writer.WriteLine()
                writer.WriteLine(Marker + JsonSerializer.Serialize(names))
                writer.Flush()
                stream.Flush(True)
            End Using
        End Using
    End Sub
End Class
