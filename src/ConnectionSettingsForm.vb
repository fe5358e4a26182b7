' Shows a fixed-size dialog that edits the web keypad base URL and device token, starting from the
' AppSettings passed to the constructor. The stored token is decrypted through SettingsStore to
' fill the masked field. On Save the URL is checked, a new AppSettings is built with a freshly
' encrypted token, and SettingsStore persists it. Callers read Saved after the dialog closes with
' OK; after Cancel it still returns the settings the dialog was opened with.
Partial Friend NotInheritable Class ConnectionSettingsForm

    Private _savedSettings As AppSettings

    Public Sub New(settings As AppSettings)
        _savedSettings = settings
        Text = "HSSP Prime - Web keypad connection"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(520, 230)
        Font = New Font("Segoe UI", 9.0F)

        Dim urlLabel As New Label() With {.Text = "Web keypad base URL", .AutoSize = True,
                                          .Location = New Point(22, 22)}
        _url.SetBounds(22, 48, 470, 29)
        _url.Text = settings.BaseUrl
        Dim tokenLabel As New Label() With {
            .Text = "Device token (from your Drupal site administrator)", .AutoSize = True,
            .Location = New Point(22, 93)
        }
        _token.SetBounds(22, 119, 470, 29)
        _token.UseSystemPasswordChar = True
        ' Any failure to decrypt the stored token leaves the field blank instead of stopping the
        ' dialog from opening, so saving then stores whatever is typed.
        Try
            _token.Text = SettingsStore.DecryptToken(settings.ProtectedDeviceToken)
        Catch
            _token.Text = ""
        End Try

        Dim explanation As New Label() With {
            .Text = "The token is encrypted for this Windows user and is never stored in plain text.",
            .AutoSize = True, .ForeColor = Color.DimGray, .Location = New Point(22, 157)
        }

        Dim saveButton As New Button() With {.Text = "Save", .Location = New Point(332, 188), .Size = New Size(75, 28)}
        ' Cancel carries its own DialogResult, so it closes the form without running SaveSettings.
        ' Save has none and closes only through SaveSettings.
        Dim cancelButton As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel,
                                               .Location = New Point(417, 188), .Size = New Size(75, 28)}
        Controls.AddRange({urlLabel, _url, tokenLabel, _token, explanation, saveButton, cancelButton})
        ' Pressing Enter in either text box triggers Save.
        AcceptButton = saveButton
        AddHandler saveButton.Click, AddressOf SaveSettings
    End Sub

    Public ReadOnly Property Saved As AppSettings
        Get
            Return _savedSettings
        End Get
    End Property

    Private Sub SaveSettings(sender As Object, e As EventArgs)
        Dim parsedUrl As Uri = Nothing
        If Not Uri.TryCreate(_url.Text.Trim(), UriKind.Absolute, parsedUrl) OrElse parsedUrl.Scheme <> Uri.UriSchemeHttps Then
            MessageBox.Show(Me, "Enter a valid HTTPS URL.", "Invalid URL",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Clearing DialogResult keeps the dialog open so the URL can be corrected.
            DialogResult = DialogResult.None
            Return
        End If

        Try
            _savedSettings = New AppSettings() With {
                .BaseUrl = parsedUrl.ToString().TrimEnd("/"c),
                .ProtectedDeviceToken = SettingsStore.EncryptToken(_token.Text.Trim())
            }
            SettingsStore.Save(_savedSettings)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(Me, "Could not save settings: " & ex.Message, "Save failed",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            DialogResult = DialogResult.None
        End Try
    End Sub
End Class
