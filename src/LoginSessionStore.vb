' Persists the last login outcome to a JSON file, by default under the user's local application
' data folder. The session cookies are serialized, passed through WindowsDpapi.Protect and
' Base64-encoded. Each write goes to a uniquely named temporary file that is flushed to disk and
' then swapped in, so the state file is replaced whole.
Imports System.Convert
Imports System.Environment
Imports System.Guid
Imports System.IO
Imports System.Text.Json

''' <summary>Stores the last known log-in status and its protected session cookies.</summary>
Friend NotInheritable Class LoginSessionStore
    Private ReadOnly _path As String

    Public Sub New(Optional statePath As String = Nothing)
        _path = If(statePath,
                   Path.Combine(GetFolderPath(SpecialFolder.LocalApplicationData),
                                "HSSPPrime",
                                "login-session.json"))
    End Sub

    Public Function Load() As SavedLoginState
        ' Nothing means no state was ever saved; an unreadable or null file yields a default
        ' state, which reads as logged out.
        If Not File.Exists(_path) Then Return Nothing
        Try
            Return If(JsonSerializer.Deserialize(Of SavedLoginState)(File.ReadAllText(_path)),
                      New SavedLoginState())
        Catch
            Return New SavedLoginState()
        End Try
    End Function

    ''' <summary>Returns only cookies that may restore the saved session.</summary>
    Public Function ReadCookies(state As SavedLoginState) As List(Of SavedLoginCookie)
        ' A logged-out or absent state returns an empty list without touching the protected data.
        If state Is Nothing OrElse state.LoggedOut Then Return New List(Of SavedLoginCookie)()
        Return If(JsonSerializer.Deserialize(Of List(Of SavedLoginCookie))(
                   WindowsDpapi.Unprotect(FromBase64String(state.ProtectedCookies))),
                  New List(Of SavedLoginCookie)())
    End Function

    Public Sub SaveVerified(cookies As List(Of SavedLoginCookie))
        Dim cookieBytes = JsonSerializer.SerializeToUtf8Bytes(cookies)
        WriteState(New SavedLoginState() With {
                    .LoggedOut = False,
                    .ProtectedCookies = ToBase64String(WindowsDpapi.Protect(cookieBytes))})
    End Sub

    Public Sub SaveLoggedOut()
        WriteState(New SavedLoginState())
    End Sub

    Private Sub WriteState(state As SavedLoginState)
        Directory.CreateDirectory(Path.GetDirectoryName(_path))
        ' The GUID suffix gives each write its own temporary file, which CreateNew requires not to
        ' exist yet.
        Dim temporaryPath = _path & "." & NewGuid().ToString("N") & ".tmp"
        Dim stateJson = JsonSerializer.SerializeToUtf8Bytes(state)
        ' Flush to disk before replacing the state file.
        Using stream As New FileStream(temporaryPath, FileMode.CreateNew, FileAccess.Write, FileShare.None, 4096, FileOptions.WriteThrough)
            stream.Write(stateJson, 0, stateJson.Length)
            stream.Flush(True)
        End Using
        ' File.Replace needs an existing target, so the first save moves the temporary file into
        ' place instead.
        If File.Exists(_path) Then File.Replace(temporaryPath, _path, Nothing) Else File.Move(temporaryPath, _path)
    End Sub
End Class
