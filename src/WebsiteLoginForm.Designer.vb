Imports Microsoft.Web.WebView2.WinForms

Partial Friend NotInheritable Class WebsiteLoginForm
    Inherits Form

    Private ReadOnly _browser As New WebView2 With {.Dock = DockStyle.Fill}
    Private ReadOnly _message As New Label With {.Dock = DockStyle.Top, .Height = 56, .Text = "Sign in on the ZENVORIO TECH website below. The app verifies your login automatically.", .Padding = New Padding(12)}
    Private ReadOnly _timer As New Timer With {.Interval = 3000}

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _generation += 1
            HasVerifiedSession = False
            _administrator = False
            _timer.Dispose()
            _client.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
