Partial Friend NotInheritable Class MainForm
    Inherits Form

    ' One entry per line, in the order Caps Lock, Num Lock, Scroll Lock.
    Friend ReadOnly _lineNames(2), _onCodes(2), _offCodes(2) As TextBox
    Friend ReadOnly _lineButtons(2) As StateTriggerButton
    Friend ReadOnly _sourceKind As New ComboBox With {.Bounds = New Rectangle(146, 324, 100, 27), .DropDownStyle = ComboBoxStyle.DropDownList}
    Friend ReadOnly _sourceLocation As New TextBox With {.Bounds = New Rectangle(256, 324, 528, 27)}
    Friend ReadOnly _saveNames As New Button With {.Text = "Save names", .Bounds = New Rectangle(16, 364, 140, 32)}
    Friend ReadOnly _polling As New Button With {.Text = "Polling on/off", .Bounds = New Rectangle(172, 364, 140, 32)}
    Friend ReadOnly _loginButton As New Button With {.Text = "Website login", .Bounds = New Rectangle(328, 364, 140, 32)}
    Friend ReadOnly _importActivation As New Button With {.Text = "Import activation…", .Bounds = New Rectangle(484, 364, 140, 32)}
    Friend ReadOnly _connection As New Button With {.Text = "Connection…", .Bounds = New Rectangle(640, 364, 144, 32)}
    Friend ReadOnly _account As New Label With {.Bounds = New Rectangle(16, 410, 768, 24)}
    Friend ReadOnly _trialStatus As New Label With {.Bounds = New Rectangle(16, 436, 768, 24)}
    Friend ReadOnly _pollStatus As New Label With {.Bounds = New Rectangle(16, 462, 768, 24), .Text = "Trigger polling is off."}
    Friend ReadOnly _reportStatus As New Label With {.Bounds = New Rectangle(16, 488, 768, 44)}
    Private ReadOnly _timer As New Timer With {.Interval = 1000}

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Reports still in flight end with the window.
            _reports.Cancel()
            _timer.Dispose()
            _poller.Dispose()
            _trial.Dispose()
            _login.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
