Partial Friend NotInheritable Class ConnectionSettingsForm
    Inherits Form

    Private ReadOnly _url As New TextBox()
    Private ReadOnly _token As New TextBox()

End Class
