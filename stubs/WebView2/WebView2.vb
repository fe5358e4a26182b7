' Stand-in for Microsoft.Web.WebView2.WinForms.WebView2, which needs Microsoft Edge's WebView2
' runtime (Windows only): an address box above the page's text. See README.md.
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control

        Private ReadOnly _address As New TextBox With {.Dock = DockStyle.Top}
        Private ReadOnly _page As New Label With {.Dock = DockStyle.Fill, .Padding = New Padding(8), .UseMnemonic = False}
        Private _core As CoreWebView2

        Public Sub New()
            Controls.Add(_page)
            Controls.Add(_address)
            ' Enter in the address box navigates like a browser's address bar.
            AddHandler _address.KeyDown, Sub(sender, e)
                                             If e.KeyCode = Keys.Enter AndAlso _core IsNot Nothing Then _core.Navigate(_address.Text.Trim())
                                         End Sub
        End Sub

        ''' <summary>Nothing until EnsureCoreWebView2Async has run.</summary>
        Public ReadOnly Property CoreWebView2 As CoreWebView2
            Get
                Return _core
            End Get
        End Property

        Public Function EnsureCoreWebView2Async(environment As CoreWebView2Environment) As Task
            If _core Is Nothing Then _core = New CoreWebView2(AddressOf ShowPage)
            Return Task.FromResult(True)
        End Function

        Private Sub ShowPage(address As String, text As String)
            _address.Text = address
            _page.Text = text
        End Sub
    End Class
End Namespace
