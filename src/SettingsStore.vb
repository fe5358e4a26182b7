''' <summary>
''' Saves the app settings as indented JSON in an HSSPPrime folder under the user's local
''' application data, and keeps the device token only as DPAPI-protected Base64 text. Load always
''' hands back an object: a missing, unreadable or malformed file, or one holding JSON null, all
''' fall back to a new AppSettings with its defaults. Save writes a temporary file next to the
''' settings file and then swaps it in, so a failed write leaves the previous file as it was.
''' EncryptToken and DecryptToken convert between the plain token and the stored string, and an
''' empty or null input gives an empty string without calling DPAPI.
''' </summary>
Friend NotInheritable Class AppSettings
    ''' <summary>Base HTTPS URL of the host-specific web keypad.</summary>
    Public Property BaseUrl As String = "https://keypad.example/automation"
    ''' <summary>DPAPI-protected device token provisioned by the site owner.</summary>
    Public Property ProtectedDeviceToken As String = ""
End Class

Friend NotInheritable Class SettingsStore
    Private Shared ReadOnly SettingsPath As String =
        IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                        "HSSPPrime", "settings.json")

    Private Sub New()
    End Sub

    Public Shared Function Load() As AppSettings
        Try
            If IO.File.Exists(SettingsPath) Then
                Dim settings = System.Text.Json.JsonSerializer.Deserialize(Of AppSettings)(
                    IO.File.ReadAllText(SettingsPath))
                If settings IsNot Nothing Then Return settings
            End If
        Catch
        End Try

        Return New AppSettings()
    End Function

    Public Shared Sub Save(settings As AppSettings)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(SettingsPath))
        Dim json = System.Text.Json.JsonSerializer.Serialize(
            settings, New System.Text.Json.JsonSerializerOptions() With {.WriteIndented = True})
        Dim temporaryPath = SettingsPath & ".tmp"
        IO.File.WriteAllText(temporaryPath, json, New System.Text.UTF8Encoding(False))
        ' File.Replace needs the destination to exist, so Move handles the first save; passing
        ' Nothing keeps no backup copy of the old file.
        If IO.File.Exists(SettingsPath) Then IO.File.Replace(temporaryPath, SettingsPath, Nothing) Else IO.File.Move(temporaryPath, SettingsPath)
    End Sub

    Public Shared Function EncryptToken(token As String) As String
        If String.IsNullOrEmpty(token) Then Return ""
        Return Convert.ToBase64String(
            WindowsDpapi.Protect(Text.Encoding.UTF8.GetBytes(token)))
    End Function

    ''' <summary>
    ''' Bad Base64 text or a blob that DPAPI refuses to unprotect throws to the caller, because
    ''' nothing here catches the exception.
    ''' </summary>
    Public Shared Function DecryptToken(token As String) As String
        If String.IsNullOrEmpty(token) Then Return ""
        Return Text.Encoding.UTF8.GetString(
            WindowsDpapi.Unprotect(Convert.FromBase64String(token)))
    End Function
End Class
